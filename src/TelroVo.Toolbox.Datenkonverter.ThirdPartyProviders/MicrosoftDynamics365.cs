/*
 * Recognises a tax-audit export by its file names, works out the client and fiscal-year settings
 * from its index.xml and account files, and reads the semicolon-separated master and ledger text
 * files into the import object's lists. DatenfelderErmitteln turns the column descriptions in
 * index.xml into name-to-position dictionaries on ThirdPartyProvidersImport. Every reader then
 * finds its fields by name in those dictionaries, so that method must run before any of them.
 * MandantenstammAusWirtschaftsjahr builds one Mandantenstamm from the supplier block, the validity
 * range and scans of the account and person files. DatenEinlesen chooses the files by exact name
 * and runs the master readers, which share one running-balance dictionary keyed by account, and
 * then the posting readers, which append to ListeBuchung.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections;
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
    /// Implements IThirdPartyProvider for one export layout. The many fixed boolean properties tell
    /// the host form which import options exist and which are preselected. The real work happens in
    /// three steps: CanConvert checks the file names, MandantenstammAusWirtschaftsjahr proposes
    /// client and fiscal-year data, and DatenEinlesen fills a ThirdPartyProvidersImport. The class
    /// keeps only two pieces of state between calls, Dict_Verdichtung and encoding. Everything else
    /// is passed in through faktoren and thirdPartyProvidersImport, so a reader depends only on
    /// what earlier steps stored in those objects.
    /// </summary>
    class MicrosoftDynamics365 : IThirdPartyProvider
    {
        /// <summary>
        /// Constant preparation mode reported to the host. It has no setter, so every export
        /// handled by this class reports the same mode.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        /// <summary>
        /// Plain settable flag of the interface. Its value is stored only, and no branch in this
        /// class reads it.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }


        /// <summary>
        /// The following read-only flags declare which import options this source offers. They are
        /// constants, so the host cannot change them through this class.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        /// <summary>
        /// Postings are offered and preselected. In DatenEinlesen a single switch,
        /// faktoren.Chk_Buchungen, controls all three posting files: glentry.txt,
        /// custledgerentry.txt and vendorledgerentry.txt.
        /// </summary>
        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }
        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Customers are offered and preselected. DatenEinlesen picks up customer.txt only while
        /// faktoren.Chk_Debitoren is true.
        /// </summary>
        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }
        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Financial accounting is offered and preselected as a whole. The individual files are
        /// still controlled by the separate Chk_ switches checked in DatenEinlesen.
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }
        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Vendors are offered and preselected. DatenEinlesen picks up vendor.txt only while
        /// faktoren.Chk_Kreditoren is true.
        /// </summary>
        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }
        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Client data cannot be deselected: the option is disabled but checked, so
        /// MandantenstammAusWirtschaftsjahr always applies.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }
        public bool chk_Mandant_Checked
        {
            get { return true; }
        }
        /// <summary>
        /// Open-item lists are neither offered nor selected. No reader in this class produces them.
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }
        public bool chk_OpListen_Checked
        {
            get { return false; }
        }
        /// <summary>
        /// Chart-of-accounts import is offered and preselected. DatenEinlesen reads glaccount.txt
        /// only while faktoren.Chk_Sachkonten is true.
        /// </summary>
        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }
        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }
        /// <summary>
        /// Balance lists are offered and preselected. The balances come from the "Net Change"
        /// columns of the master files that Sachkontenstamm, Debitorenstamm and Kreditorenstamm
        /// read, not from a separate file.
        /// </summary>
        public bool chk_SaldenListen_Enabled
        {
            get { return true; }
        }
        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }

        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        /// <summary>
        /// Freischalten aller freien Felder im Datenübernahmeformular
        /// </summary>
        public bool FreieFelder
        {
            get { return true; }
        }

        public bool skipKonten_Standard
        {
            get { return true; }
        }

        /// <summary>
        /// Only the prepend variant of prefix handling is available: Voranstellen is enabled and
        /// Ersetzen is disabled, and neither is preselected. The readers prepend
        /// faktoren.Praefix_Debitor or Praefix_Kreditor whenever
        /// faktoren.Praefix_Personen_Voranstellen is true.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get { return true; }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get { return true; }
        }
        /// <summary>
        /// Default prefix value offered for customer numbers. With a prefix of 1, customer "0042"
        /// becomes "10042" before the numeric round trip. The inner zeros stay because they are no
        /// longer leading.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 1; }
        }
        /// <summary>
        /// Default prefix value offered for vendor numbers. It is applied the same way as the
        /// customer prefix.
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 7; }
        }

        /// <summary>
        /// The class does not override ToString, so object.ToString returns the namespace-qualified
        /// type name. Callers take Split('.').Last() to get the bare class name, for example as
        /// Mandantenstamm.Provider.
        /// </summary>
        public string NameDerKlasse
        {
            get { return ToString(); }
        }

        /// <summary>
        /// Returns true only when the given paths include a file named exactly glentry.txt,
        /// compared in lower case, and a file whose name contains "index" anywhere. Despite its
        /// name, customerFilename holds the ledger file name here. The two flags are collected over
        /// the whole list and tested after the loop, so path order does not matter. An empty
        /// sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool result = false;
            string customerFilename = "glentry.txt";
            string XMLFilename = "index";
            bool CustomerFound = false;
            bool XMLFound = false;
            foreach (string str in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(str);
                // FileInfo.Name is the last path segment only, so a folder called glentry.txt
                // higher up the path does not count. "GLENTRY.TXT" matches because the name is
                // lowered first.
                if (fi.Name.ToLower().Equals(customerFilename))
                {
                    CustomerFound = true;
                }
                // A substring test, so both "index.xml" and any other file with "index" in its
                // name set the flag. It is not limited to the XML descriptor.
                if (fi.Name.ToLower().Contains(XMLFilename))
                {
                    XMLFound = true;
                }

            }

            // Both flags are plain booleans that are already computed, so the non-short-circuit &
            // behaves like && here.
            if (CustomerFound & XMLFound)
            {
                result = true;
            }
            return result;

        }

        /// <summary>
        /// Lists the provider names this class answers to. SetControls checks a requested name
        /// against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            var providerClasses = new List<string>
            {
                "MicrosoftDynamics365"
            };
            return providerClasses;

        }

        /// <summary>
        /// Ordinal, case-sensitive comparison against EmbeddedProvider: a name that differs only in
        /// letter case returns false. The loop stops at the first hit. An empty provider list would
        /// always return false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            foreach (var klasse in EmbeddedProvider())
            {
                if (klasse == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm, even on failure. Failure shows as
        /// Result false or an empty Mandantennummer. The flow is detection check, then a single
        /// index.xml lookup, then the supplier name and place, the fiscal year from Validity,
        /// account-length scans of glaccount, customer and vendor files, and finally an optional
        /// stored client file. The faktoren parameter is replaced by a fresh local object, so
        /// nothing is written back to the caller's instance.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            List<Mandantenstamm> Liste = new List<Mandantenstamm>();

            Analyse analyse = new Analyse();
            // ErkennungArt = "automatisch" oder "manuell"
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Only the manual mode runs the provider check. Automatic mode assumes the export was
            // already recognised and marks the result valid straight away.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // A failed manual check returns at once. If ErrorResult answers "OK", the client
            // number is cleared first. Otherwise the object is returned as
            // FremdanbieterCheckManuell left it.
            if (mandantenstamm.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Liste.Add(mandantenstamm);
                    return Liste;
                }
                Liste.Add(mandantenstamm);
                return Liste;
            }

            List<string> customerFile;
            // Searches all subfolders for index.xml. The ToLower on a literal changes nothing, and
            // Windows file matching ignores case anyway, so "Index.XML" is found too.
            customerFile = new List<string>(Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories));

            // More than one index.xml means several exports sit under the chosen folder. The
            // result of Error_AnzahlJahre_Result, given the count and the bare class name, is
            // converted to a string and discarded. The method then returns a single entry with
            // Result false and no client number.
            if (customerFile.Count > 1)
            {
                mandantenstamm.Error_AnzahlJahre_Result(customerFile.Count, NameDerKlasse.Split('.').Last()).ToString();
                customerFile.Clear();
                mandantenstamm.Mandantennummer = string.Empty;
                mandantenstamm.Result = false;
                Liste.Add(mandantenstamm);
                return Liste;
            }

            // A new Faktoren and ThirdPartyProvidersImport are created locally. Path_Import on the
            // local copy is all that DatenfelderErmitteln needs to fill Dict_Sachkonten for the
            // account scan below.
            faktoren = new Faktoren();
            ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();

            faktoren.Path_Import = PathZeitraum;
            // Must run before the account scan. Otherwise Dict_Sachkonten would be empty and the
            // scan would fall back to column 1 for the name and column 0 for the number.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            string customerFilename = "customer.txt";
            string vendorFilename = "vendor.txt";
            string accountFilename = "glaccount.txt";
            string entryFilename = "glentry.txt";
            string SalesLedgerStatis = "custledgerentry.txt";
            string PurchasesLedgerStatis = "vendorledgerentry.txt";
            // FirstOrDefault yields null when no index.xml exists. File.Exists(null) returns
            // false, so both XML blocks are skipped and the name and fiscal-year fields stay as
            // they were.
            var file = customerFile.FirstOrDefault();

            if (File.Exists(file))
            {

                FileInfo fileinfo = new FileInfo(file);
                string ordner = fileinfo.Directory.Name;

                List<string> data = new List<string>();

                XmlDocument doc = new XmlDocument();
                // With no resolver, XmlDocument does not fetch the DTD or other external resources
                // that index.xml refers to. Loading then depends only on the file itself.
                doc.XmlResolver = null;
                doc.Load(fileinfo.FullName);

                // Collects every DataSupplier element anywhere below the root. Each one is turned
                // into a flat string in the next loop.
                XmlNodeList nodeList = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                for (int i = 0; i < nodeList.Count; i++)
                {
                    // Removing every "/" turns closing tags into opening ones, so one split can
                    // cut out each value. For example, <Name>A</Name><Location>X</Location>
                    // becomes <Name>A<Name><Location>X<Location>. Any slash inside a value is
                    // removed too.
                    data.Add(nodeList[i].InnerXml.Replace("/", ""));
                }



                // If there are several DataSupplier blocks, each one overwrites the same fields,
                // so the last block wins.
                for (int i = 0; i < data.Count; i++)
                {
                    // For "<Name>A &amp; B<Name><Location>X<Location><Comment>c<Comment>" the
                    // split gives ["", "A &amp; B", "", "X", "", "c", ""]. Index 1 is the name and
                    // index 3 the place. This relies on Name coming before Location in the block.
                    string[] result = data[i].Split(new[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                    // InnerXml keeps entities escaped, so "A & B" arrives as "A &amp; B" and is
                    // stored as "A und B". Other entities are left as they are.
                    string name = result[1].Replace("&amp;", "und");
                    string ort = result[3];
                    mandantenstamm.Name1 = name;
                    mandantenstamm.Kurzbezeichnung = name;
                    mandantenstamm.Ort = ort;
                    // The folder that holds index.xml is recorded as the source path for later
                    // steps.
                    mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName;
                    mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                    mandantenstamm.Result = true;


                }

            }

            // The second pass over the same index.xml finds the fiscal-year range. Any exception
            // here is shown in an information box and processing continues with the account scan.
            if (File.Exists(file))
            {
                try
                {
                    List<string> asdf = new List<string>();

                    FileInfo fileinfo = new FileInfo(file);
                    mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName;

                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    doc.Load(fileinfo.FullName);

                    try
                    {

                        // All URL elements in the document, i.e. the file names of every described
                        // table, are collected and sorted. Their order decides which table's
                        // Validity is used.
                        XmlNodeList nodeList = doc.DocumentElement.GetElementsByTagName("URL");

                        for (int i = 0; i <= nodeList.Count - 1; i++)
                        {
                            asdf.Add(nodeList[i].InnerXml);

                        }

                        // The sort is alphabetical, so the fiscal year comes from the
                        // alphabetically first table that has a usable Validity range, not from
                        // any particular file.
                        asdf = asdf.OrderBy(q => q).ToList();
                    }
                    catch (Exception ex) { }


                    Zeitraum zeitraum = new Zeitraum();
                    List<Zeitraum> zeiten = new List<Zeitraum>();

                    XmlDocument docs = new XmlDocument();
                    docs.XmlResolver = null;
                    docs.Load(fileinfo.FullName);
                    // The tables are matched against the sorted URL list, so several tables can
                    // contribute a period. The outer loop fixes the order.
                    XmlNodeList nodeList2 = docs.DocumentElement.SelectNodes("//Media//Table");
                    try
                    {
                        for (int g = 0; g < asdf.Count; g++)
                        {
                            foreach (XmlNode x in nodeList2)
                            {
                                // A Table without a URL child makes SelectSingleNode return null,
                                // and .InnerText then throws. The catch further out ends the whole
                                // matching loop, keeping the periods found so far.
                                if (x.SelectSingleNode("URL").InnerText == asdf[g])
                                {
                                    // Tables without a Validity element are passed over, so they
                                    // never supply a period.
                                    var fromTo = x.SelectSingleNode("Validity");
                                    if (fromTo != null)
                                    {
                                        try
                                        {

                                            // Tries each child of Validity in turn. A child
                                            // lacking From or To throws on .InnerText and is
                                            // skipped by the continue. The first child that has
                                            // both yields the period, and the break stops there.
                                            foreach (XmlNode dokument in fromTo.ChildNodes)
                                            {
                                                zeitraum = new Zeitraum();
                                                zeitraum.Datei = asdf[g];
                                                try
                                                {
                                                    zeitraum.Anfang = dokument.SelectSingleNode("From").InnerText;
                                                    zeitraum.Ende = dokument.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }
                                                zeiten.Add(zeitraum);
                                                // The break leaves only the inner child loop. The
                                                // URL and table loops keep going, so every table
                                                // with a valid range adds one Zeitraum.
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
                    catch (Exception es)
                    { }

                    List<string> von = new List<string>();

                    // Only the first collected period is used. The foreach with break simply takes
                    // zeiten[0] as "begin;end".
                    if (zeiten.Count > 0)
                    {
                        foreach (Zeitraum eintrag in zeiten)
                        {
                            von.Add(eintrag.Anfang + ";" + eintrag.Ende);
                            break;
                        }

                        //2015-01-01T00:00:00;2019-12-31T00:00:00
                        string[] zeit = von[0].Split(';');
                        // Under de-DE the "/" in a custom format stands for the culture's date
                        // separator ".", so "31.12.2019" matches "dd/MM/yyyy". Only the begin
                        // value is tested. The end value is assumed to have the same layout.
                        string[] datumFormat = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        DateTime timre;

                        if (DateTime.TryParseExact(zeit[0], datumFormat, new CultureInfo("de-DE"),
                                       DateTimeStyles.None, out timre))
                        {
                            // Reads fixed positions from the dotted form: "01.01.2015" gives day
                            // "01", month "01" and year "2015". Jahr takes the begin year.
                            mandantenstamm.WjBeginn = zeit[0];
                            mandantenstamm.WjBeginnTag = zeit[0].Substring(0, 2);
                            mandantenstamm.WjBeginnMonat = zeit[0].Substring(3, 2);
                            mandantenstamm.WjBeginnJahr = zeit[0].Substring(6, 4);
                            mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                            // The end date is cut at the same positions, so "31.12.2015" gives day
                            // "31", month "12" and year "2015". A shorter string throws and ends
                            // up in the information box.
                            mandantenstamm.WjEnde = zeit[1];
                            mandantenstamm.WjEndeTag = zeit[1].Substring(0, 2);
                            mandantenstamm.WjEndeMonat = zeit[1].Substring(3, 2);
                            mandantenstamm.WjEndeJahr = zeit[1].Substring(6, 4);

                        }

                        else
                        {

                            // The fallback reads fixed positions as yyyyMMdd. For example,
                            // "20150131" gives day "31", month "01" and year "2015", and WjBeginn
                            // becomes "31.01.2015". Dashes are removed first, so an ISO value
                            // such as "2015-01-31T00:00:00" is read the same way.
                            zeit[0] = zeit[0].Replace("-", string.Empty);
                            zeit[1] = zeit[1].Replace("-", string.Empty);
                            mandantenstamm.WjBeginnTag = zeit[0].Substring(6, 2);
                            mandantenstamm.WjBeginnMonat = zeit[0].Substring(4, 2);
                            mandantenstamm.WjBeginnJahr = zeit[0].Substring(0, 4);
                            mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                            mandantenstamm.WjEndeTag = zeit[1].Substring(6, 2);
                            mandantenstamm.WjEndeMonat = zeit[1].Substring(4, 2);
                            mandantenstamm.WjEndeJahr = zeit[1].Substring(0, 4);
                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The message box is informational only. The Mandantenstamm keeps the values
                    // set before the failure and the method continues.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }


            #region Sachkontenstamm
            // A single try covers the account-number scan and the person-account length scan. Any
            // exception skips the rest of both without a message and goes straight to the
            // stored-client lookup.
            try
            {
                List<string> asdf = new List<string>();
                List<string> inhalt = new List<string>();
                // Only the first glaccount.txt found is scanned. The Replace and ToLower on the
                // constant leave it unchanged.
                asdf = new List<string>(Directory.EnumerateFiles(PathZeitraum, accountFilename.Replace(" ", string.Empty).ToLower(), System.IO.SearchOption.AllDirectories));
                if (asdf.Count > 0)
                {
                    //Ermitteln von Superschlüsseln
                    int Dict_Sachkonten_Bank = 1;
                    // The number column defaults to 0 and the name column to 1. The column names
                    // in Dict_Sachkonten keep their dots, so the "Nr." lookup runs second and wins
                    // over "Nr" when both exist.
                    int i = 0;
                    int wert;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out wert))
                    {
                        Dict_Sachkonten_Bank = wert;
                    }
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out wert))
                    {
                        i = wert;

                    }
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out wert))
                    {
                        i = wert;

                    }
                    string superschlüssel_Bank = String.Empty;
                    string superschlüssel_Forderungen = String.Empty;
                    string superschlüssel_Geldtransit = String.Empty;
                    string superschlüssel_Kasse = String.Empty;
                    string superschlüssel_EntgelteRoheErzeugnisse = String.Empty;
                    string superschlüssel_EntgelteHandelswaren = String.Empty;
                    string superschlüssel_Eröffnung = String.Empty;
                    string superschlüssel_Verbindlichkeiten = String.Empty;
                    // ReadAllLines uses the class-wide encoding, UTF-8 by default, so the file
                    // must be in that encoding for names to compare correctly.
                    inhalt = new List<string>(System.IO.File.ReadAllLines(asdf[0], encoding));

                    // Each of the eight loops below scans the whole file for the first posting
                    // account whose name starts with a fixed prefix and keeps its number. Summary
                    // and heading rows are excluded first, so a sum row called "Bank gesamt"
                    // cannot be chosen.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        // Column 1 is always tested for "summe", whatever the name column index
                        // is. A row with fewer than two fields throws here and ends the whole try
                        // block.
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            // Column 2 is tested only when it exists. "bis-summe" and "von-summe"
                            // rows are excluded like plain "summe" and "ueberschrift" rows.
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                // The name is stripped of straight and German quotes and lowered
                                // before StartsWith. So "Bank Sparkasse" matches, but "Postbank"
                                // does not, because the prefix must be at the start.
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    superschlüssel_Bank = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    // The Int64 round trip drops leading zeros: "01200" becomes
                                    // "1200". A non-numeric number throws and ends the whole scan
                                    // block.
                                    superschlüssel_Bank = Convert.ToString(Convert.ToInt64(superschlüssel_Bank));
                                    // Only the first matching row counts. Later bank accounts are
                                    // ignored, so row order in glaccount.txt decides which one is
                                    // used.
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for names starting with "ford lul". The result feeds
                    // superschlüssel_Forderungen.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                                {
                                    superschlüssel_Forderungen = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_Forderungen = Convert.ToString(Convert.ToInt64(superschlüssel_Forderungen));
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for names starting with "geldtransit". The result feeds
                    // superschlüssel_Geldtransit.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    superschlüssel_Geldtransit = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_Geldtransit = Convert.ToString(Convert.ToInt64(superschlüssel_Geldtransit));
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for "kasse". Here ToLower runs before the German quotes are
                    // removed, which gives the same result because those quote marks have no case.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                                {
                                    superschlüssel_Kasse = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_Kasse = Convert.ToString(Convert.ToInt64(superschlüssel_Kasse));
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for names starting with "entgelt erworb konz". The number goes
                    // into superschlüssel_EntgelteRoheErzeugnisse.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                                {
                                    superschlüssel_EntgelteRoheErzeugnisse = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_EntgelteRoheErzeugnisse = Convert.ToString(Convert.ToInt64(superschlüssel_EntgelteRoheErzeugnisse));
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for "edv-software", which writes the same variable as the previous
                    // loop. When both names exist, this later match replaces the earlier one.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                                {
                                    superschlüssel_EntgelteRoheErzeugnisse = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_EntgelteRoheErzeugnisse = Convert.ToString(Convert.ToInt64(superschlüssel_EntgelteRoheErzeugnisse));
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for "bilanzeroeffnungskonto". The result feeds
                    // superschlüssel_Eröffnung.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto"))
                                {
                                    superschlüssel_Eröffnung = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_Eröffnung = Convert.ToString(Convert.ToInt64(superschlüssel_Eröffnung));
                                    break;
                                }
                            }
                        }
                    }
                    // Same scan for "verbdlk lul". The result feeds
                    // superschlüssel_Verbindlichkeiten.
                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        if (!inhalt[b].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                        {
                            if (inhalt[b].Split(';').Count() <= 2 || !(inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")
                            || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || inhalt[b].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                if (inhalt[b].Split(';').ElementAt(Dict_Sachkonten_Bank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul"))
                                {
                                    superschlüssel_Verbindlichkeiten = inhalt[b].Split(';').ElementAt(i).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    superschlüssel_Verbindlichkeiten = Convert.ToString(Convert.ToInt64(superschlüssel_Verbindlichkeiten));
                                    break;
                                }
                            }
                        }
                    }


                    // SkrParameter receives all eight numbers. Any name that was not found is
                    // passed as an empty string.
                    mandantenstamm.SkrParameter(mandantenstamm, superschlüssel_Bank, superschlüssel_Forderungen, superschlüssel_Geldtransit, superschlüssel_Kasse,
                        superschlüssel_EntgelteRoheErzeugnisse, superschlüssel_Eröffnung, superschlüssel_Verbindlichkeiten);

                    // LaengeSachkonten is only marked as determined when it has a value after
                    // SkrParameter. Otherwise Art_Laenge_Sachkonten is left unchanged.
                    if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                    { mandantenstamm.Art_Laenge_Sachkonten = "ermittelt"; }




                }

                #endregion Sachkontenstamm

                #region Personenstamm

                List<string> asdfKreditoren = new List<string>();
                List<string> asdfDebitoren = new List<string>();


                // Digit counts of the numeric person numbers are collected per type and combined.
                // Personen_Laengen then derives the person-account length from them.
                List<int> LaengeDebitoren = new List<int>();
                List<int> LaengeKreditoren = new List<int>();
                List<int> LaengeAlle = new List<int>();

                #region Debitoren
                // Only the first customer.txt found is scanned.
                asdfDebitoren = new List<string>(Directory.EnumerateFiles(PathZeitraum, customerFilename.ToLower(), System.IO.SearchOption.AllDirectories));
                if (asdfDebitoren.Count > 0)
                {
                    inhalt = new List<string>(System.IO.File.ReadAllLines(asdfDebitoren[0], encoding));

                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        // Always reads column 0 rather than the index from Dict_Debitoren. The
                        // number must be the first field.
                        string Debitor = inhalt[b].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                        double zahl;
                        // The double round trip drops leading zeros before the length is counted:
                        // "10001" counts 5, "0042" counts 2. Non-numeric values such as a header
                        // are left out.
                        if (double.TryParse(Debitor, out zahl))
                        {
                            Debitor = zahl.ToString();
                            LaengeDebitoren.Add(Debitor.Length);
                            LaengeAlle.Add(Debitor.Length);
                        }
                    }
                }
                #endregion

                // The file list and contents are cleared so the vendor scan starts from empty
                // lists. Only the length lists carry over.
                asdfDebitoren.Clear();
                inhalt.Clear();

                #region Kreditoren
                asdfKreditoren = new List<string>(Directory.EnumerateFiles(PathZeitraum, vendorFilename.ToLower(), System.IO.SearchOption.AllDirectories));
                if (asdfKreditoren.Count > 0)
                {

                    // Vendor numbers go into both LaengeKreditoren and LaengeAlle, mirroring the
                    // customer scan.
                    inhalt = new List<string>(System.IO.File.ReadAllLines(asdfKreditoren[0], encoding));

                    for (int b = 0; b < inhalt.Count; b++)
                    {
                        string Kreditor = inhalt[b].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                        double zahl;
                        if (double.TryParse(Kreditor, out zahl))
                        {
                            Kreditor = zahl.ToString();
                            LaengeAlle.Add(Kreditor.Length);
                            LaengeKreditoren.Add(Kreditor.Length);
                        }
                    }
                }
                #endregion

                // Personen_Laengen receives the per-type and combined length lists. It can set
                // Result to false, which ends the method with an empty client number.
                mandantenstamm.Personen_Laengen(mandantenstamm, LaengeDebitoren, LaengeKreditoren, LaengeAlle);
                if (mandantenstamm.Result == false)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Liste.Add(mandantenstamm);
                    return Liste;
                }

                // Person numbers shorter than five digits trigger a yes/no prompt. The message
                // says the prepend-prefix switch cannot redirect them.
                if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                {
                    // Yes only clears the work lists and continues with the data determined so
                    // far.
                    if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?"
                        , "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                    {
                        asdfDebitoren.Clear();
                        LaengeDebitoren.Clear();
                        LaengeKreditoren.Clear();
                        LaengeAlle.Clear();
                        asdf.Clear();
                        inhalt.Clear();
                        asdfKreditoren.Clear();
                    }
                    else
                    {
                        asdfDebitoren.Clear();
                        LaengeDebitoren.Clear();
                        LaengeKreditoren.Clear();
                        LaengeAlle.Clear();
                        asdf.Clear();
                        inhalt.Clear();
                        asdfKreditoren.Clear();
                        // No replaces the whole result with a fresh Mandantenstamm, discarding
                        // everything determined, and returns it as the only list entry.
                        mandantenstamm = new Mandantenstamm();
                        Liste.Add(mandantenstamm);
                        return Liste;
                    }
                }


                #endregion


                asdfDebitoren.Clear();
                inhalt.Clear();
                LaengeDebitoren.Clear();
            }
            catch (Exception ex)
            {
            }
            // A stored client file dtb_mandant2.csv anywhere below the folder is handed to
            // MandantenstammGespeichert. This step also runs after a failed scan block.
            var file1 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (file1.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, file1);
            }


            #region beenden

            // The single Mandantenstamm goes out as the only list element, regardless of how many
            // steps succeeded.
            Liste.Add(mandantenstamm);

            #endregion


            return Liste;
        }

        /// <summary>
        /// Maps an old account number, after prefixing and the numeric round trip, to a
        /// consolidation account. Both person readers look up AltKonto here to fill VERDICHTKONTO.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();



        /// <summary>
        /// Encoding for every text file read in this class: the ReadAllLines scans, PrepareData and
        /// the posting StreamReaders. It defaults to UTF-8.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Entry point for the actual import. It locates the six source files, rebuilds the column
        /// maps, then reads master data (G/L, customers, vendors) before postings (customer ledger,
        /// vendor ledger, G/L ledger). Each reader appends to lists on thirdPartyProvidersImport.
        /// Files whose switch in faktoren is off keep an empty path and their reader is not called.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // A fresh dictionary per run, so totals from an earlier import do not leak into the
            // balance merging done by the three master readers.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();


            #region Dateien ermitteln

            FileInfo fileinfo;

            string path_debitoren = string.Empty;
            string path_kreditoren = string.Empty;
            string path_sachkonten = string.Empty;
            string path_PosBuchungen = string.Empty;
            string path_Pos_Debitoren = string.Empty;
            string path_Pos_Kreditoren = string.Empty;

            string customerFilename = "customer.txt";
            string vendorFilename = "vendor.txt";
            string accountFilename = "glaccount.txt";
            string entryFilename = "glentry.txt";
            string SalesLedgerStatis = "custledgerentry.txt";
            string PurchasesLedgerStatis = "vendorledgerentry.txt";
            List<string> files = new List<string>();
            // Every .txt file below Path_Import is considered, in all subfolders.
            files = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories));

            foreach (var file in files.ToList())
            {
                fileinfo = new FileInfo(file);
                // The name is lowered and its spaces removed before comparing, so "GL Entry.txt"
                // matches "glentry.txt". If several folders hold the same file, the one enumerated
                // last wins.
                string day = fileinfo.Name.ToLower().Replace(" ", string.Empty);

                if (day.Equals(customerFilename))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_debitoren = fileinfo.FullName;
                    }
                }
                else if (day.Equals(vendorFilename))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_kreditoren = fileinfo.FullName;
                    }
                }
                else if (day.Equals(accountFilename))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_sachkonten = fileinfo.FullName;
                    }
                }
                else if (day.Equals(entryFilename))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_PosBuchungen = fileinfo.FullName;
                    }
                }
                else if (day.Equals(SalesLedgerStatis))
                {
                    // Both ledger-entry files depend on Chk_Buchungen as well, not on the customer
                    // or vendor switches.
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Pos_Debitoren = fileinfo.FullName;
                    }
                }
                else if (day.Equals(PurchasesLedgerStatis))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Pos_Kreditoren = fileinfo.FullName;
                    }
                }
            }

            // Rebuilds all six column dictionaries from index.xml under Path_Import. It must run
            // before the readers, which find every field by header name through these
            // dictionaries.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);


            // G/L master data runs first, so G/L account balances claim their keys in
            // Dict_Abgleich_Saldenliste before customer and vendor balances are merged in.
            if (!string.IsNullOrEmpty(path_sachkonten))
            {
                Sachkontenstamm(path_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_debitoren))
            {
                Debitorenstamm(path_debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kreditoren))
            {
                Kreditorenstamm(path_kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // The posting readers run after all masters. Only the customer, vendor and G/L ledger
            // variants are called here.
            if (!string.IsNullOrEmpty(path_Pos_Debitoren))
            {
                Buchungen_Debitoren_9090(path_Pos_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Pos_Kreditoren))
            {
                Buchungen_Kreditoren_9090(path_Pos_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_PosBuchungen))
            {
                Buchungen_Sachkonten_9090(path_PosBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


            #endregion Dateien ermitteln

        }

        /// <summary>
        /// Fills the six name-to-column dictionaries from the first index.xml found under
        /// faktoren.Path_Import. For each described table whose URL equals one of the six file
        /// names, it numbers the named columns in order. Afterwards it warns once if the G/L ledger
        /// lacks fields the posting readers rely on. Without an index.xml the dictionaries stay
        /// empty, and the readers then skip every row.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            #region Debitorenstamm

            // All dictionaries are replaced, not merged, so a second call starts from scratch and
            // earlier mappings are lost.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();

            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int>();
            #endregion

            string XMLFilename = "index.xml";
            List<string> files = new List<string>();
            files = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, XMLFilename.ToLower(), System.IO.SearchOption.AllDirectories));
            if (files.Count > 0)
            {
                // A DirectoryInfo built from a file path has the containing folder as Parent. Only
                // the first index.xml found is used.
                DirectoryInfo di = new DirectoryInfo(files.First());
                di = di.Parent;
                string hinweisMeldung = string.Empty;

                if (File.Exists(Path.Combine(di.FullName, XMLFilename)))
                {


                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    try
                    {
                        // If loading fails, the message box reports a missing or faulty index.xml.
                        // The readers then run with whatever dictionaries were filled before the
                        // failure.
                        doc.Load(Path.Combine(di.FullName, XMLFilename));
                        // Each Media/Table element describes one data file. Its URL names the file
                        // and its VariableLength lists the columns in field order.
                        foreach (XmlNode x in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL is compared in lower case against the exact file name, so
                            // "Customer.txt" matches. A table without a URL element throws here
                            // and ends the whole scan through the outer catch.
                            if ((x.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("customer.txt"))
                            {
                                // A table without VariableLength makes fromTo null. The foreach
                                // then throws, and the catch moves on to the next table.
                                var fromTo = x.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Column positions in the semicolon-separated file are
                                    // zero-based, so the first named column gets 0.
                                    int i = 0;

                                    #region Debitor
                                    // Children without a Name element, such as delimiter settings,
                                    // throw on .InnerText and are skipped without advancing i. So
                                    // i counts only named columns and matches the field index in
                                    // customer.txt.
                                    foreach (XmlNode dokument in fromTo.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // Dots are removed so that lookups use dot-free keys:
                                            // "No." becomes "No" and "VAT Registration No."
                                            // becomes "VAT Registration No".
                                            datenfeld.Feld = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);


                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        // A repeated column name keeps its first position. i still
                                        // advances, so the columns after it keep their true
                                        // positions.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, i);
                                        }
                                        i++;
                                    }


                                    #endregion
                                }
                                catch (Exception ex) { continue; }
                            }
                            // Vendor columns are numbered the same way, with dots removed, into
                            // Dict_Kreditoren.
                            if ((x.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("vendor.txt"))
                            {
                                var fromTo = x.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;

                                    #region Kreditor
                                    foreach (XmlNode dokument in fromTo.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, i);
                                        }
                                        i++;
                                    }


                                    #endregion
                                }
                                catch (Exception ex) { continue; }
                            }
                            // Unlike the other files, G/L account column names keep their dots.
                            // That is why Sachkontenstamm looks up "No." and the account scan
                            // tries both "Nr" and "Nr.".
                            if ((x.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("glaccount.txt"))
                            {
                                var fromTo = x.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    #region Sachkonten
                                    foreach (XmlNode dokument in fromTo.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = dokument.SelectSingleNode("Name").InnerText;
                                            datenfeld.Description = dokument.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, i);
                                        }
                                        i++;
                                    }


                                    #endregion
                                }
                                catch (Exception ex) { continue; }
                            }
                            // Ledger column names lose their dots: "G/L Account No." becomes "G/L
                            // Account No", while the slash stays.
                            if ((x.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("glentry.txt"))
                            {
                                var fromTo = x.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    #region Buchungen Sachkonten
                                    foreach (XmlNode dokument in fromTo.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Description, i);
                                        }
                                        i++;
                                    }

                                    #endregion
                                }
                                catch (Exception ex) { continue; }
                            }
                            // Customer ledger columns go into Dict_Buchungen_Debitoren with dots
                            // removed, for Buchungen_Debitoren_9090.
                            if ((x.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("custledgerentry.txt"))
                            {
                                var fromTo = x.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    #region Buchungen Debitoren
                                    foreach (XmlNode dokument in fromTo.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Debitoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(datenfeld.Description, i);
                                        }
                                        i++;
                                    }


                                    #endregion
                                }
                                catch (Exception ex) { continue; }
                            }
                            // Vendor ledger columns go into Dict_Buchungen_Kreditoren with dots
                            // removed. This catch has no continue because it ends the loop body
                            // anyway.
                            if ((x.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("vendorledgerentry.txt"))
                            {
                                var fromTo = x.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    #region Buchungen Kreditoren
                                    foreach (XmlNode dokument in fromTo.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = dokument.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(datenfeld.Description, i);
                                        }
                                        i++;
                                    }


                                    #endregion
                                }
                                catch (Exception ex) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                            "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Shown only when the parent folder of the found file does not contain
                    // index.xml after all.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                        "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }


                #region hinweisMeldung

                // The four flags collect which expected G/L ledger fields are absent, so one
                // combined message can list all of them.
                bool lagsentry = true;
                bool transactionno = true;
                bool sourcetype = true;
                bool Account_Pos = true;
                string Hinweis = string.Empty;

                // Checked against the dot-free keys. Without "Document Date", the posting readers
                // leave BELEGDATUM unset.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Document Date"))
                {
                    lagsentry = false;
                    Hinweis += "Buchungen Sachkonten haben kein Feld => Document Date\r\n";
                }
                // Without "Transaction No", every G/L posting row is skipped, because the posting
                // readers require that field.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaction No"))
                {
                    transactionno = false;
                    Hinweis += "\r\nBuchungen Sachkonten haben kein Feld => Transaction No\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Source Type"))
                {
                    sourcetype = false;
                    Hinweis += "\r\nBuchungen Sachkonten haben kein Feld => Source Type\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Source No"))
                {
                    Account_Pos = false;
                    Hinweis += "\r\nBuchungen Sachkonten haben kein Feld => Source No\r\n";
                }
                // The key has no dot because DatenfelderErmitteln removed it. The message shows
                // the source spelling "VAT Prod. Posting Group" instead.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("VAT Prod Posting Group"))
                {
                    Account_Pos = false;
                    Hinweis += "\r\nBuchungen Sachkonten haben kein Feld => VAT Prod. Posting Group\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Global Dimension 1 Code"))
                {
                    Account_Pos = false;
                    Hinweis += "\r\nBuchungen Sachkonten haben kein Feld => Global Dimension 1 Code\r\n";
                }



                // Only a warning: the message says results will be wrong, but the conversion is
                // not stopped.
                if (!lagsentry || !transactionno || !sourcetype || !Account_Pos)
                {
                    MessageBox.Show(Hinweis + "\r\n\r\nBitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen." , "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                #endregion
                files.Clear();


            }

        }

        /// <summary>
        /// Reads customer.txt into ListeStammDebitoren and, when a "Net Change (LCY)" column
        /// exists, into ListeSaldenDebitoren. Each row gets a number: prefixed, normalized,
        /// optionally multiplied and range-checked. Rows that fail are skipped or go to the shared
        /// hint list. Balances are merged by final account number through
        /// Dict_Abgleich_Saldenliste. Both lists are sorted numerically at the end, unless the user
        /// aborts.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each record at ";" using the class encoding. Fields are then
            // indexed by the positions from Dict_Debitoren.
            List<string[]> records = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // A 1-based record counter, passed to ErrorResult so the user sees which record
            // failed.
            int datensatz = 0;

            foreach (string[] data in records)
            {
                Personenkonto tblStamm = new Personenkonto();
                Saldo tblSaldo = new Saldo();
                string ad2 = string.Empty;

                datensatz++;

                #region Debitoren


                try
                {
                    tblStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    tblStamm.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int Dict_Debitoren_Nr;
                    // Without a "No" column every row ends at the continue further down, so the
                    // method produces nothing.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("No", out Dict_Debitoren_Nr))
                    {
                        tblStamm.AltKonto = data[Dict_Debitoren_Nr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        // The prefix goes on before the numeric round trip. With prefix "1",
                        // "0042" becomes "10042", which then stays "10042".
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            tblStamm.AltKonto = faktoren.Praefix_Debitor + tblStamm.AltKonto;
                        }

                        double zahl;
                        // The double round trip removes leading zeros: "00123" becomes "123".
                        // KONTO is set only here, so a non-numeric number leaves KONTO as
                        // Personenkonto initialised it.
                        if (double.TryParse(tblStamm.AltKonto, out zahl))
                        {
                            tblStamm.AltKonto = zahl.ToString();
                            tblStamm.KONTO = tblStamm.AltKonto;
                        }

                        double zahll;
                        // A non-numeric KONTO is dropped silently while a chart-of-accounts change
                        // is active. Otherwise the record is flagged Abgelehnt and listed in the
                        // static hint list shared across readers.
                        if (!(double.TryParse(tblStamm.KONTO, out zahll)))
                        {
                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                            else
                            {

                                tblStamm.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(tblStamm);
                                continue;
                            }


                        }

                        // Scales the number when the multiplier is above 1. With a multiplier of
                        // 10, account 12345 becomes 123450. The range check below tests this
                        // scaled value.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            tblStamm.KONTO = Convert.ToString(Convert.ToInt64(tblStamm.KONTO) * faktoren.Multiplikator_Personenkonten); // war #11 bei SKR03 nach SKR04
                        }
                        // The final number must lie within Neu_Skr_Von_Debitoren to
                        // Neu_Skr_Bis_Debitoren, inclusive.
                        if ((Convert.ToInt64(tblStamm.KONTO) < faktoren.Neu_Skr_Von_Debitoren) || (Convert.ToInt64(tblStamm.KONTO) > faktoren.Neu_Skr_Bis_Debitoren))
                        {
                            // OK lists the record and goes on with the next one. Any other answer
                            // returns at once, leaving the remaining rows unread and the lists
                            // unsorted.
                            if (tblStamm.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(tblStamm);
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

                    int Dict_Debitoren_Bezeichnung;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out Dict_Debitoren_Bezeichnung))
                    {
                        tblStamm.KURZBEZ = data[Dict_Debitoren_Bezeichnung].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        tblStamm.BEZEICHNUNG = tblStamm.KURZBEZ;
                        // An empty name is replaced by "automatische Anlage" so the account always
                        // has a label.
                        if (string.IsNullOrEmpty(tblStamm.KURZBEZ))
                        {
                            tblStamm.KURZBEZ = "automatische Anlage";
                            tblStamm.BEZEICHNUNG = tblStamm.KURZBEZ;
                        }
                    }

                    int Dict_Debitoren_BezeichnungErgaenzung;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out Dict_Debitoren_BezeichnungErgaenzung))
                    {
                        tblStamm.BEZEICHNUNG2 = data[Dict_Debitoren_BezeichnungErgaenzung].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_Strasse;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Address", out Dict_Debitoren_Strasse))
                    {
                        tblStamm.STRASSE = data[Dict_Debitoren_Strasse].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_Adresse_2;
                    // Address 2 is read before City on purpose, because an empty City falls back
                    // to it.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Address 2", out Dict_Debitoren_Adresse_2))
                    {
                        ad2 = data[Dict_Debitoren_Adresse_2].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }


                    int Dict_Debitoren_PLZ;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out Dict_Debitoren_PLZ))
                    {
                        tblStamm.PLZ = data[Dict_Debitoren_PLZ].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_Ort;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("City", out Dict_Debitoren_Ort))
                    {
                        tblStamm.ORT = data[Dict_Debitoren_Ort].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (string.IsNullOrEmpty(tblStamm.ORT))
                        {
                            tblStamm.ORT = ad2;
                        }

                    }
                    int Dict_Debitoren_Land;
                    // Two spellings of the country column are accepted. If both exist, the later
                    // "LaenderRegionscode" overwrites.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out Dict_Debitoren_Land))
                    {
                        // Replacing "DE" turns "DE" into "D" for LAND. LandIsoCode keeps the
                        // unchanged value, and only when it is exactly two characters long, for
                        // example "DE".
                        tblStamm.LAND = data[Dict_Debitoren_Land].Replace("\"", "")
                            .Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (data[Dict_Debitoren_Land].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            tblStamm.LandIsoCode = data[Dict_Debitoren_Land].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out Dict_Debitoren_Land))
                    {
                        tblStamm.LAND = data[Dict_Debitoren_Land].Replace("\"", "")
                            .Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (data[Dict_Debitoren_Land].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            tblStamm.LandIsoCode = data[Dict_Debitoren_Land].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                    }


                    int Dict_Debitoren_Telefon;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out Dict_Debitoren_Telefon))
                    {
                        tblStamm.TELEFON1 = data[Dict_Debitoren_Telefon].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_EmAdresse;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out Dict_Debitoren_EmAdresse))
                    {
                        tblStamm.EMAIL = data[Dict_Debitoren_EmAdresse].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_Umsatzsteuer_ID;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("VAT Registration No", out Dict_Debitoren_Umsatzsteuer_ID))
                    {
                        tblStamm.USTID = data[Dict_Debitoren_Umsatzsteuer_ID].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                    }



                    string AltValue = string.Empty;
                    // Looked up with the final AltKonto, so the keys in Dict_Verdichtung must
                    // include any prefix and have no leading zeros.
                    if (Dict_Verdichtung.ContainsKey(tblStamm.AltKonto))
                    {
                        AltValue = Dict_Verdichtung[tblStamm.AltKonto];
                    }
                    tblStamm.VERDICHTKONTO = AltValue;

                    if (!string.IsNullOrEmpty(tblStamm.VERDICHTKONTO))
                    {
                        // The consolidation account is mapped through the old chart and then
                        // extended. A non-numeric result throws in Convert.ToInt64 and goes to
                        // ErrorResult.
                        tblStamm.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(tblStamm.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        tblStamm.VerdichtungskontoErweitern(Convert.ToInt64(tblStamm.VERDICHTKONTO), faktoren);
                    }

                    tblStamm.TypKonto = "D";

                    // The master record is stored before the balance is read, so a bad balance
                    // value still leaves the customer in ListeStammDebitoren.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(tblStamm);

                    int Dict_Debitoren_Saldo;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Net Change (LCY)", out Dict_Debitoren_Saldo))
                    {
                        tblSaldo.AltKonto = tblStamm.AltKonto;
                        tblSaldo.KONTO = tblStamm.KONTO;
                        tblSaldo.BEZEICHNUNG = tblStamm.KURZBEZ;

                        tblSaldo.JahrBewegung = Math.Round(Convert.ToDouble(data[Dict_Debitoren_Saldo].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);
                        // The signed net change is split into a debit or credit amount: -80.5
                        // gives JvkZHaben 80.5, and 120 gives JvkzSoll 120. EndSaldo then comes
                        // back as debit minus credit.
                        if (tblSaldo.JahrBewegung < 0)
                        {
                            tblSaldo.JvkZHaben = (tblSaldo.JahrBewegung) * -1;
                        }
                        else
                        {
                            tblSaldo.JvkzSoll = tblSaldo.JahrBewegung;
                        }


                        // SaldoLetzterMonat receives the split annual amounts before EndSaldo is
                        // set.
                        tblSaldo.SaldoLetzterMonat(Convert.ToDouble(tblSaldo.JvkzSoll), Convert.ToDouble(tblSaldo.JvkZHaben), faktoren);
                        tblSaldo.EndSaldo = tblSaldo.JvkzSoll - tblSaldo.JvkZHaben;

                        // Dict_Abgleich_Saldenliste is shared by the three master readers and
                        // keyed by KONTO. The first occurrence of a number adds both the list
                        // entry and the total.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(tblSaldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(tblSaldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(tblSaldo.KONTO, tblSaldo.EndSaldo);
                        }
                        else
                        {
                            // A repeated number adds its EndSaldo to the stored total. Two rows
                            // for 10001 with 50 and 30 leave 80.
                            double endsaldo_neu = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[tblSaldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[tblSaldo.KONTO] = endsaldo_neu + tblSaldo.EndSaldo;

                            // The existing entry is searched in the customer list only. When
                            // found, all opening, annual and fourteen period debit and credit
                            // amounts are added field by field.
                            var searchBEST = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == tblSaldo.KONTO);
                            if (searchBEST != null)
                            {
                                searchBEST.EbSoll += tblSaldo.EbSoll;
                                searchBEST.EbHaben += tblSaldo.EbHaben;
                                searchBEST.EbSaldo += tblSaldo.EbSaldo;
                                searchBEST.JvkzSoll += tblSaldo.JvkzSoll;
                                searchBEST.JvkZHaben += tblSaldo.JvkZHaben;
                                searchBEST.EndSaldo += tblSaldo.EndSaldo;
                                searchBEST.Soll01 += tblSaldo.Soll01;
                                searchBEST.Soll02 += tblSaldo.Soll02;
                                searchBEST.Soll03 += tblSaldo.Soll03;
                                searchBEST.Soll04 += tblSaldo.Soll04;
                                searchBEST.Soll05 += tblSaldo.Soll05;
                                searchBEST.Soll06 += tblSaldo.Soll06;
                                searchBEST.Soll07 += tblSaldo.Soll07;
                                searchBEST.Soll08 += tblSaldo.Soll08;
                                searchBEST.Soll09 += tblSaldo.Soll09;
                                searchBEST.Soll10 += tblSaldo.Soll10;
                                searchBEST.Soll11 += tblSaldo.Soll11;
                                searchBEST.Soll12 += tblSaldo.Soll12;
                                searchBEST.Soll13 += tblSaldo.Soll13;
                                searchBEST.Soll14 += tblSaldo.Soll14;
                                searchBEST.Haben01 += tblSaldo.Haben01;
                                searchBEST.Haben02 += tblSaldo.Haben02;
                                searchBEST.Haben03 += tblSaldo.Haben03;
                                searchBEST.Haben04 += tblSaldo.Haben04;
                                searchBEST.Haben05 += tblSaldo.Haben05;
                                searchBEST.Haben06 += tblSaldo.Haben06;
                                searchBEST.Haben07 += tblSaldo.Haben07;
                                searchBEST.Haben08 += tblSaldo.Haben08;
                                searchBEST.Haben09 += tblSaldo.Haben09;
                                searchBEST.Haben10 += tblSaldo.Haben10;
                                searchBEST.Haben11 += tblSaldo.Haben11;
                                searchBEST.Haben12 += tblSaldo.Haben12;
                                searchBEST.Haben13 += tblSaldo.Haben13;
                                searchBEST.Haben14 += tblSaldo.Haben14;
                            }

                        }


                    }


                }
                catch (Exception ex)
                {
                    // ErrorResult decides: "OK" skips the failing record, and anything else ends
                    // the method without sorting.
                    if (tblStamm.ErrorResult(ex, datensatz).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

                #endregion
            }

            records.Clear();

            // Sorts by numeric account, so "9" comes before "10". A non-numeric KONTO would throw
            // here, because this sort is not guarded.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            try
            {
                // The master sort is guarded. If a number cannot be converted, the list keeps its
                // file order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Reads vendor.txt exactly as Debitorenstamm reads customer.txt. The differences are the
        /// vendor prefix and range, TypKonto "K", and a net change that is negated before the
        /// debit/credit split. The merged balances go into ListeSaldenKreditoren through the same
        /// shared Dict_Abgleich_Saldenliste.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int datensatz = 0;

            foreach (string[] data in records)
            {
                Personenkonto tblStamm = new Personenkonto();
                Saldo tblSaldo = new Saldo();
                string ad2 = string.Empty;
                datensatz++;

                #region Kreditoren

                try
                {

                    tblStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    tblStamm.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int Dict_Kreditoren_Nr;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("No", out Dict_Kreditoren_Nr))
                    {
                        tblStamm.AltKonto = data[Dict_Kreditoren_Nr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The vendor prefix goes on before the numeric round trip, just as for
                            // customers.
                            tblStamm.AltKonto = faktoren.Praefix_Kreditor + tblStamm.AltKonto;
                        }

                        double zahl;
                        if (double.TryParse(tblStamm.AltKonto, out zahl))
                        {
                            tblStamm.AltKonto = zahl.ToString();
                            tblStamm.KONTO = tblStamm.AltKonto;
                        }
                        double zahll;
                        if (!(double.TryParse(tblStamm.KONTO, out zahll)))
                        {
                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                            else
                            {
                                tblStamm.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(tblStamm);
                                continue;
                            }

                        }

                        // The same multiplier as for customers applies. With 10, vendor 70001
                        // becomes 700010 before the range check.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            tblStamm.KONTO = Convert.ToString(Convert.ToInt64(tblStamm.KONTO) * faktoren.Multiplikator_Personenkonten); // war #11 bei SKR03 nach SKR04
                        }
                        // The range check uses the vendor bounds Neu_Skr_Von_Kreditoren and
                        // Neu_Skr_Bis_Kreditoren.
                        if ((Convert.ToInt64(tblStamm.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) || (Convert.ToInt64(tblStamm.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren))
                        {
                            if (tblStamm.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(tblStamm);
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


                    int Dict_Kreditoren_Bezeichnung;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out Dict_Kreditoren_Bezeichnung))
                    {
                        tblStamm.KURZBEZ = data[Convert.ToInt32(Dict_Kreditoren_Bezeichnung)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        tblStamm.BEZEICHNUNG = tblStamm.KURZBEZ;
                        if (string.IsNullOrEmpty(tblStamm.KURZBEZ))
                        {
                            tblStamm.KURZBEZ = "automatische Anlage";
                            tblStamm.BEZEICHNUNG = tblStamm.KURZBEZ;
                        }
                    }
                    int Dict_Kreditoren_BezeichnungErgaenzung;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out Dict_Kreditoren_BezeichnungErgaenzung))
                    {
                        tblStamm.BEZEICHNUNG2 = data[Convert.ToInt32(Dict_Kreditoren_BezeichnungErgaenzung)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Kreditoren_Strasse;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Address", out Dict_Kreditoren_Strasse))
                    {
                        tblStamm.STRASSE = data[Convert.ToInt32(Dict_Kreditoren_Strasse)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_Adresse_2;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Address 2", out Dict_Debitoren_Adresse_2))
                    {
                        ad2 = data[Dict_Debitoren_Adresse_2].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Kreditoren_PLZ;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out Dict_Kreditoren_PLZ))
                    {
                        tblStamm.PLZ = data[Convert.ToInt32(Dict_Kreditoren_PLZ)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Debitoren_Ort;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("City", out Dict_Debitoren_Ort))
                    {
                        tblStamm.ORT = data[Dict_Debitoren_Ort].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (string.IsNullOrEmpty(tblStamm.ORT))
                        {
                            tblStamm.ORT = ad2;
                        }

                    }
                    int Dict_Kreditoren_Land;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out Dict_Kreditoren_Land))
                    {
                        tblStamm.LAND = data[Convert.ToInt32(Dict_Kreditoren_Land)].Replace("\"", "")
                            .Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (data[Convert.ToInt32(Dict_Kreditoren_Land)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            tblStamm.LandIsoCode = data[Convert.ToInt32(Dict_Kreditoren_Land)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                    }
                    // The second country spelling overwrites the first when both columns exist.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out Dict_Kreditoren_Land))
                    {
                        tblStamm.LAND = data[Convert.ToInt32(Dict_Kreditoren_Land)].Replace("\"", "")
                            .Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (data[Convert.ToInt32(Dict_Kreditoren_Land)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            tblStamm.LandIsoCode = data[Convert.ToInt32(Dict_Kreditoren_Land)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                    }
                    int Dict_Kreditoren_Telefon;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out Dict_Kreditoren_Telefon))
                    {
                        tblStamm.TELEFON1 = data[Convert.ToInt32(Dict_Kreditoren_Telefon)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Kreditoren_EmAdresse;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out Dict_Kreditoren_EmAdresse))
                    {
                        tblStamm.EMAIL = data[Convert.ToInt32(Dict_Kreditoren_EmAdresse)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    int Dict_Kreditoren_USTID;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("VAT Registration No", out Dict_Kreditoren_USTID))
                    {
                        tblStamm.USTID = data[Convert.ToInt32(Dict_Kreditoren_USTID)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }


                    string AltValue = string.Empty;
                    if (Dict_Verdichtung.ContainsKey(tblStamm.AltKonto))
                    {
                        AltValue = Dict_Verdichtung[tblStamm.AltKonto];
                    }
                    tblStamm.VERDICHTKONTO = AltValue;

                    if (!string.IsNullOrEmpty(tblStamm.VERDICHTKONTO))
                    {
                        tblStamm.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(tblStamm.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        tblStamm.VerdichtungskontoErweitern(Convert.ToInt64(tblStamm.VERDICHTKONTO), faktoren);
                    }

                    // The type code "K" marks vendors, where customers get "D".
                    tblStamm.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(tblStamm);

                    int Dict_Kreditoren_Saldo;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Net Change (LCY)", out Dict_Kreditoren_Saldo))
                    {
                        tblSaldo.AltKonto = tblStamm.AltKonto;
                        tblSaldo.KONTO = tblStamm.KONTO;
                        tblSaldo.BEZEICHNUNG = tblStamm.KURZBEZ;

                        // The sign is flipped: a vendor net change of 250 becomes -250, so
                        // JvkZHaben is 250 and EndSaldo is -250. A negative source value ends up
                        // on the debit side instead.
                        tblSaldo.JahrBewegung = Math.Round((Convert.ToDouble(data[Dict_Kreditoren_Saldo].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd())) * -1, 2);
                        if (tblSaldo.JahrBewegung < 0)
                        {
                            tblSaldo.JvkZHaben = (tblSaldo.JahrBewegung) * -1;
                        }
                        else
                        {
                            tblSaldo.JvkzSoll = tblSaldo.JahrBewegung;
                        }

                        tblSaldo.SaldoLetzterMonat(Convert.ToDouble(tblSaldo.JvkzSoll), Convert.ToDouble(tblSaldo.JvkZHaben), faktoren);
                        tblSaldo.EndSaldo = tblSaldo.JvkzSoll - tblSaldo.JvkZHaben;

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(tblSaldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(tblSaldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(tblSaldo.KONTO, tblSaldo.EndSaldo);
                        }
                        else
                        {
                            double endsaldo_neu = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[tblSaldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[tblSaldo.KONTO] = endsaldo_neu + tblSaldo.EndSaldo;

                            // Accumulation searches the vendor list only, mirroring the customer
                            // reader.
                            var searchBEST = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == tblSaldo.KONTO);
                            if (searchBEST != null)
                            {
                                searchBEST.EbSoll += tblSaldo.EbSoll;
                                searchBEST.EbHaben += tblSaldo.EbHaben;
                                searchBEST.EbSaldo += tblSaldo.EbSaldo;
                                searchBEST.JvkzSoll += tblSaldo.JvkzSoll;
                                searchBEST.JvkZHaben += tblSaldo.JvkZHaben;
                                searchBEST.EndSaldo += tblSaldo.EndSaldo;
                                searchBEST.Soll01 += tblSaldo.Soll01;
                                searchBEST.Soll02 += tblSaldo.Soll02;
                                searchBEST.Soll03 += tblSaldo.Soll03;
                                searchBEST.Soll04 += tblSaldo.Soll04;
                                searchBEST.Soll05 += tblSaldo.Soll05;
                                searchBEST.Soll06 += tblSaldo.Soll06;
                                searchBEST.Soll07 += tblSaldo.Soll07;
                                searchBEST.Soll08 += tblSaldo.Soll08;
                                searchBEST.Soll09 += tblSaldo.Soll09;
                                searchBEST.Soll10 += tblSaldo.Soll10;
                                searchBEST.Soll11 += tblSaldo.Soll11;
                                searchBEST.Soll12 += tblSaldo.Soll12;
                                searchBEST.Soll13 += tblSaldo.Soll13;
                                searchBEST.Soll14 += tblSaldo.Soll14;
                                searchBEST.Haben01 += tblSaldo.Haben01;
                                searchBEST.Haben02 += tblSaldo.Haben02;
                                searchBEST.Haben03 += tblSaldo.Haben03;
                                searchBEST.Haben04 += tblSaldo.Haben04;
                                searchBEST.Haben05 += tblSaldo.Haben05;
                                searchBEST.Haben06 += tblSaldo.Haben06;
                                searchBEST.Haben07 += tblSaldo.Haben07;
                                searchBEST.Haben08 += tblSaldo.Haben08;
                                searchBEST.Haben09 += tblSaldo.Haben09;
                                searchBEST.Haben10 += tblSaldo.Haben10;
                                searchBEST.Haben11 += tblSaldo.Haben11;
                                searchBEST.Haben12 += tblSaldo.Haben12;
                                searchBEST.Haben13 += tblSaldo.Haben13;
                                searchBEST.Haben14 += tblSaldo.Haben14;
                            }

                        }
                    }
                }
                catch (Exception ex)
                {
                    if (tblStamm.ErrorResult(ex, datensatz).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
                #endregion
            }

            records.Clear();

            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Reads glaccount.txt into G/L master records, subaccounts and balances. Summary and
        /// heading rows are dropped. Each number is mapped through the old chart and extended.
        /// Master records are first collected locally and then reduced to one per final KONTO,
        /// while balances for the same KONTO are merged. All three result lists are sorted
        /// numerically at the end.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // This local list makes it possible to keep only the first master record per mapped
            // account after the loop.
            List<Sachkonto> liste_Sachkonten = new List<Sachkonto>();
            List<string[]> records = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int datensatz = 0;

            foreach (string[] data in records)
            {
                datensatz++;
                Sachkonto sk = new Sachkonto();
                Unterkonto uk = new Unterkonto();
                Saldo tblSaldo = new Saldo();
                try
                {
                    // The summary filters use fixed columns 1, 2 and 3, not the name column index,
                    // matching the account scan in MandantenstammAusWirtschaftsjahr.
                    if (data[1].Replace("\"", "").ToLower().Contains("summe"))
                    {
                        continue;
                    }
                    if (data.Length > 2)
                    {
                        if (data[2].Replace("\"", "").ToLower().Contains("summe"))
                        {
                            continue;
                        }
                        if (data[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                        {
                            continue;
                        }
                        if (data[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                        {
                            continue;
                        }
                        if (data[2].Replace("\"", "").ToLower().Contains("von-summe"))
                        {
                            continue;
                        }
                    }

                    // Column 3 is tested for "überschrift" spelled with an umlaut, while column 2
                    // is tested for the "ueberschrift" spelling.
                    if (data.Length > 3)
                    {
                        if (data[3].Replace("\"", "").ToLower().Contains("überschrift"))
                        {
                            continue;
                        }
                    }

                    #region Sachkonten
                    sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int Dict_Sachkonten_AltKonto;
                    // The key keeps its dot here, because DatenfelderErmitteln does not strip dots
                    // from the glaccount.txt column names.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("No.", out Dict_Sachkonten_AltKonto))
                    {
                        sk.AltKonto = data[Dict_Sachkonten_AltKonto].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        double MBtestDouble;
                        // The numeric round trip drops leading zeros, so "0400" is mapped as
                        // "400".
                        if (double.TryParse(sk.AltKonto, out MBtestDouble))
                        {
                            sk.AltKonto = MBtestDouble.ToString();
                        }

                        // Konverter_Konto_Sachkonten maps the old number to the new chart. The
                        // numeric test afterwards decides whether the account can be used.
                        sk.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk.AltKonto, faktoren.KrWechselAktiv);
                        double zahl;
                        if (!(double.TryParse(sk.KONTO, out zahl)))
                        {

                            // Without a chart-of-accounts change, a non-numeric result is flagged
                            // and listed for the user. With a change active it is dropped
                            // silently.
                            if (!faktoren.KrWechselAktiv)
                            {
                                sk.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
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

                        // A mapped account "0" is dropped without a hint.
                        if (sk.KONTO == "0")
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    int Dict_Sachkonten_Name;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out Dict_Sachkonten_Name))
                    {
                        sk.KURZBEZ = data[Convert.ToInt32(Dict_Sachkonten_Name)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        sk.BEZEICHNUNG = data[Convert.ToInt32(Dict_Sachkonten_Name)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                    }

                    // A dotted number is split into main account and subaccount: "1200.01" gives
                    // KONTO "1200" and subaccount "01". The names move to the subaccount, so the
                    // main account's name fields are cleared.
                    string[] Sachkonto_Unter = sk.KONTO.Split('.');

                    if (Sachkonto_Unter.Length > 1)
                    {

                        sk.KONTO = Sachkonto_Unter[0];
                        // The subaccount gets the client number, the fiscal-year start, its
                        // suffix, the account name and the main account.
                        uk.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Sachkonto_Unter[1], sk.BEZEICHNUNG, Sachkonto_Unter[0]);
                        sk.KURZBEZ = "";
                        sk.BEZEICHNUNG = "";
                    }

                    double rot;
                    if (double.TryParse(sk.KONTO, out rot))
                    {

                        // Only a numeric KONTO is extended. Anything else is rejected or skipped
                        // before it reaches the list.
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

                    // Compared after Sachkonto_Nummern_Erweitern, so the test applies to the
                    // extended number.
                    if (sk.KONTO == "9007")
                    {
                        sk.KONTENART = "0";
                        sk.SATZART = "KA";

                    }

                    // The master record is added before the balance check, so an account excluded
                    // by SkipKonto_Check still appears in the master list.
                    liste_Sachkonten.Add(sk);
                    // A subaccount is stored only when the Unterkonto reports SATZARTUKTO "UK",
                    // which depends on what UnterkontoSachkontoErmitteln set.
                    if (uk.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                    }
                    #endregion


                    #region Saldenliste

                    int Dict_Sachkonten_Saldo;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Net Change", out Dict_Sachkonten_Saldo))
                    {
                        tblSaldo.AltKonto = sk.AltKonto;

                        bool SkipKonto = false;
                        double Zahl;
                        // Numeric numbers are passed to SkipKonto_Check in integer form, so "1200"
                        // rather than any decimal spelling.
                        if (double.TryParse(tblSaldo.AltKonto, out Zahl))
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(tblSaldo.AltKonto).ToString());
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(tblSaldo.AltKonto);
                        }
                        // A skipped account loses only its balance row. Its master record is
                        // already in liste_Sachkonten.
                        if (SkipKonto)
                        {
                            continue;
                        }

                        tblSaldo.KONTO = sk.KONTO;
                        tblSaldo.BEZEICHNUNG = sk.KURZBEZ;

                        // "Net Change" is parsed with the current culture and rounded to cents
                        // before the debit/credit split.
                        tblSaldo.JahrBewegung = Math.Round((Convert.ToDouble(data[Convert.ToInt32(Dict_Sachkonten_Saldo)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd())), 2);
                        if (tblSaldo.JahrBewegung < 0)
                        {
                            tblSaldo.JvkZHaben = (tblSaldo.JahrBewegung) * -1;
                        }
                        else
                        {
                            tblSaldo.JvkzSoll = tblSaldo.JahrBewegung;
                        }

                        tblSaldo.SaldoLetzterMonat(tblSaldo.JvkzSoll, tblSaldo.JvkZHaben, faktoren);
                        tblSaldo.EndSaldo = tblSaldo.JvkzSoll - tblSaldo.JvkZHaben;

                        // Accounts that map to the same KONTO add up. Old 1200 with 100 and old
                        // 1201 with -40, both mapped to 1800, leave 60.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(tblSaldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(tblSaldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(tblSaldo.KONTO, tblSaldo.EndSaldo);
                        }
                        else
                        {
                            double endsaldo_neu = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[tblSaldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[tblSaldo.KONTO] = endsaldo_neu + tblSaldo.EndSaldo;

                            Saldo searchBEST = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == tblSaldo.KONTO);
                            if (searchBEST != null)
                            {
                                searchBEST.EbSoll += tblSaldo.EbSoll;
                                searchBEST.EbHaben += tblSaldo.EbHaben;
                                searchBEST.EbSaldo += tblSaldo.EbSaldo;
                                searchBEST.JvkzSoll += tblSaldo.JvkzSoll;
                                searchBEST.JvkZHaben += tblSaldo.JvkZHaben;
                                searchBEST.EndSaldo += tblSaldo.EndSaldo;
                                searchBEST.Soll01 += tblSaldo.Soll01;
                                searchBEST.Soll02 += tblSaldo.Soll02;
                                searchBEST.Soll03 += tblSaldo.Soll03;
                                searchBEST.Soll04 += tblSaldo.Soll04;
                                searchBEST.Soll05 += tblSaldo.Soll05;
                                searchBEST.Soll06 += tblSaldo.Soll06;
                                searchBEST.Soll07 += tblSaldo.Soll07;
                                searchBEST.Soll08 += tblSaldo.Soll08;
                                searchBEST.Soll09 += tblSaldo.Soll09;
                                searchBEST.Soll10 += tblSaldo.Soll10;
                                searchBEST.Soll11 += tblSaldo.Soll11;
                                searchBEST.Soll12 += tblSaldo.Soll12;
                                searchBEST.Soll13 += tblSaldo.Soll13;
                                searchBEST.Soll14 += tblSaldo.Soll14;
                                searchBEST.Haben01 += tblSaldo.Haben01;
                                searchBEST.Haben02 += tblSaldo.Haben02;
                                searchBEST.Haben03 += tblSaldo.Haben03;
                                searchBEST.Haben04 += tblSaldo.Haben04;
                                searchBEST.Haben05 += tblSaldo.Haben05;
                                searchBEST.Haben06 += tblSaldo.Haben06;
                                searchBEST.Haben07 += tblSaldo.Haben07;
                                searchBEST.Haben08 += tblSaldo.Haben08;
                                searchBEST.Haben09 += tblSaldo.Haben09;
                                searchBEST.Haben10 += tblSaldo.Haben10;
                                searchBEST.Haben11 += tblSaldo.Haben11;
                                searchBEST.Haben12 += tblSaldo.Haben12;
                                searchBEST.Haben13 += tblSaldo.Haben13;
                                searchBEST.Haben14 += tblSaldo.Haben14;
                            }

                        }


                        #endregion

                    }
                }
                catch (Exception ex)
                {
                    // "OK" from ErrorResult skips the record. Any other answer returns before the
                    // deduplication and sorting below.
                    if (sk.ErrorResult(ex, datensatz).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Only the first master record per final KONTO is kept. With two old accounts mapped
            // to 1800, the one that appears first in the file supplies name and attributes.
            foreach (var group in liste_Sachkonten.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First());
            }

            liste_Sachkonten.Clear();
            records.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Subaccounts are ordered by main account and then by their own number, both compared
            // as Int64.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads glentry.txt row by row into a local list and hands the whole list at once to
        /// Buchungen_Einzeln_BSL4. Compared with Buchungen_Sachkonten_9090, it posts rows for
        /// excluded G/L accounts against their source person account instead. It prefixes both
        /// person account and contra account, sets BUCHUNGSSL "7" for postings touching the three
        /// Neu_Skr_Sv_ accounts, keeps zero amounts, and makes SortNumber unique per date.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> liste_Pos = new List<Buchung>();

            // Debit, credit and amount columns are parsed with German number rules, so "1.234,56"
            // becomes 1234.56.
            CultureInfo Deutsch = CultureInfo.CreateSpecificCulture("de-DE");
            StringReader SR;

            int Datensatz = 0;

            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();

                // ReadLine returns null at the end, and an empty row also stops the loop. Every
                // continue below reads the next row itself, because the loop has no step of its
                // own.
                while (!string.IsNullOrEmpty(line))
                {
                    Datensatz++;
                    Buchung bu = new Buchung();
                    Unterkonto uk = new Unterkonto();

                    string[] zeile;
                    string WIN1242_Personen_Konto = string.Empty;
                    try
                    {

                        // TextFieldParser with quote handling keeps a semicolon inside a quoted
                        // value: "a;b";c gives two fields.
                        SR = new StringReader(line);
                        TextFieldParser tfp = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };
                        zeile = tfp.ReadFields();
                        tfp.Dispose();
                        SR.Dispose();
                        SR = null;



                    }
                    catch (Exception)
                    {
                        // On a parse error, such as unbalanced quotes, the row is split again with
                        // quotes treated as plain text. Any remaining quote characters are removed
                        // later by the Replace calls.
                        SR = new StringReader(line);
                        TextFieldParser tfp2 = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };
                        zeile = tfp2.ReadFields();
                        tfp2.Dispose();
                        SR.Dispose();
                        SR = null;

                    }
                    try
                    {
                        #region Buchungen Sachkonten

                        bu.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int Dict_Buchungen_Sachkonten_Anlagen_Kontonr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account Type", out Dict_Buchungen_Sachkonten_Anlagen_Kontonr))
                        {
                            bu.BU_FREIESFELD13 = zeile[Dict_Buchungen_Sachkonten_Anlagen_Kontonr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Rows whose contra account type reads "anlage" are left out entirely.
                            if (bu.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Sachkonten_Belegdatum;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Posting Date", out Dict_Buchungen_Sachkonten_Belegdatum))
                        {
                            bu.BUCHUNGSDATUMTAG = zeile[Dict_Buchungen_Sachkonten_Belegdatum].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            // BuchungsDatumTag_Pruefung receives the raw source value, before it
                            // is reformatted below.
                            bu.BuchungsDatumTag_Pruefung(bu.BUCHUNGSDATUMTAG, faktoren);
                            DateTime hamburg;
                            // Parsed with the current culture. A date that does not parse skips
                            // the row.
                            if (DateTime.TryParse(bu.BUCHUNGSDATUMTAG, out hamburg))
                            {
                                // The date is rebuilt with the month padded but not the day: 5
                                // March 2020 becomes "5.03.2020".
                                string neuerTag = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string neuerMonat = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (neuerMonat.Length == 2)
                                {
                                    neuerMonat = "0" + neuerMonat;
                                }
                                string neuerJahr = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BUCHUNGSDATUMTAG = neuerTag + neuerMonat + neuerJahr;

                                // The fiscal-year month comes from the fiscal-year start, while
                                // the calendar month and year are read from the same rebuilt date.
                                bu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat
                                    (faktoren.Wj_Beginn, bu.BUCHUNGSDATUMTAG);
                                bu.KaldenderJahrMonat = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month).ToString();
                                bu.KaldenderJahrJahr = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year).ToString();

                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Sachkonten_Herkunftskennzeichen;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Source Type", out Dict_Buchungen_Sachkonten_Herkunftskennzeichen))
                        {
                            bu.Herkunftskz = zeile[Dict_Buchungen_Sachkonten_Herkunftskennzeichen].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        }

                        int Dict_Buchungen_Sachkonten_PERSONENKonto;
                        // The source number counts only when Source Type is "debitor" or
                        // "kreditor", compared in lower case. It is then prefixed by type and kept
                        // as a fallback posting account.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Source No", out Dict_Buchungen_Sachkonten_PERSONENKonto))
                        {
                            if (bu.Herkunftskz.ToLower().Equals("debitor") || bu.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                WIN1242_Personen_Konto = zeile[Dict_Buchungen_Sachkonten_PERSONENKonto].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (bu.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        WIN1242_Personen_Konto = faktoren.Praefix_Debitor + WIN1242_Personen_Konto;
                                    }
                                    else
                                    {
                                        WIN1242_Personen_Konto = faktoren.Praefix_Kreditor + WIN1242_Personen_Konto;
                                    }
                                }

                            }
                        }

                        int Dict_Buchungen_Sachkonten_Buchungsnummer;
                        // The transaction number is required. Rows without this column are
                        // skipped, and later it becomes part of SortNumber.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaction No", out Dict_Buchungen_Sachkonten_Buchungsnummer))
                        {
                            bu.SortNumber = zeile[Dict_Buchungen_Sachkonten_Buchungsnummer].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        int Dict_Buchungen_Sachkonten_EntryNoGenJrnlLine;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document Type", out Dict_Buchungen_Sachkonten_EntryNoGenJrnlLine))
                        {

                            bu.BU_FREIESFELD12 = zeile[Dict_Buchungen_Sachkonten_EntryNoGenJrnlLine].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        int Dict_Buchungen_Sachkonten_SachkontoNr;
                        // An absent column or an empty G/L account skips the row. A numeric
                        // account loses its leading zeros before the checks.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("G/L Account No", out Dict_Buchungen_Sachkonten_SachkontoNr))
                        {
                            bu.AltKonto = zeile[Dict_Buchungen_Sachkonten_SachkontoNr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(bu.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                            double xx;
                            if (double.TryParse(bu.AltKonto, out xx))
                            {
                                bu.AltKonto = xx.ToString();
                            }
                            bool SkipKonto = false;
                            double Zahl;
                            if (double.TryParse(bu.AltKonto, out Zahl))
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                            }
                            else
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                            }
                            // When the G/L account is on the skip list, the row is posted to the
                            // source person account instead, if there is one. Without a person
                            // account the row is dropped.
                            if (SkipKonto)
                            {
                                if (!string.IsNullOrEmpty(WIN1242_Personen_Konto))
                                {
                                    bu.AltKonto = WIN1242_Personen_Konto;
                                    // Ermitteln_Konto works from AltKonto, which is the person
                                    // number at this point. A rejected result sends the row to the
                                    // hint list.
                                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                                    if (bu.Abgelehnt)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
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
                                bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                                if (bu.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                        }

                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Sachkonten_Belegdatum_2;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document Date", out Dict_Buchungen_Sachkonten_Belegdatum_2))
                        {
                            bu.BELEGDATUM = zeile[Dict_Buchungen_Sachkonten_Belegdatum_2].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            DateTime hamburg;
                            if (!(DateTime.TryParse(bu.BELEGDATUM, out hamburg)))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            // Document dates are padded in both day and month: 5 March 2020
                            // becomes "05.03.2020". An unparsable date skips the row.
                            string neuerTag = Convert.ToDateTime(bu.BELEGDATUM).Day.ToString() + ".";
                            if (neuerTag.Length == 2)
                            {
                                neuerTag = "0" + neuerTag;
                            }
                            string neuerMonat = Convert.ToDateTime(bu.BELEGDATUM).Month.ToString() + ".";
                            if (neuerMonat.Length == 2)
                            {
                                neuerMonat = "0" + neuerMonat;
                            }
                            string neuerJahr = Convert.ToDateTime(bu.BELEGDATUM).Year.ToString();
                            bu.BELEGDATUM = neuerTag + neuerMonat + neuerJahr;
                            bu.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                        }


                        int Dict_Buchungen_Sachkonten_Belegnummer;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document No", out Dict_Buchungen_Sachkonten_Belegnummer))
                        {
                            // Semicolons in the document number become "-" so they cannot break
                            // later semicolon-separated output.
                            bu.BELEGNR = zeile[Dict_Buchungen_Sachkonten_Belegnummer].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        int Dict_Buchungen_Sachkonten_Externrer_Belegnummer;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("External Document No", out Dict_Buchungen_Sachkonten_Externrer_Belegnummer))
                        {
                            bu.BELEGNR2 = zeile[Dict_Buchungen_Sachkonten_Externrer_Belegnummer].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        // BELEGNR2 is then set to the transaction number, which replaces the
                        // external document number read just above.
                        bu.BELEGNR2 = bu.SortNumber;
                        int Dict_Buchungen_Sachkonten_Buchungstext;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Description", out Dict_Buchungen_Sachkonten_Buchungstext))
                        {
                            bu.BUCHUNGSTEXT = zeile[Dict_Buchungen_Sachkonten_Buchungstext].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        int Dict_Buchungen_Sachkonten_Gegenkonto;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account No", out Dict_Buchungen_Sachkonten_Gegenkonto))
                        {
                            // "DIVERSE" anywhere in the value becomes "0", and an empty contra
                            // account also becomes "0".
                            bu.AltGegenkonto = zeile[Dict_Buchungen_Sachkonten_Gegenkonto].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(bu.AltGegenkonto))
                            {
                                bu.AltGegenkonto = "0";
                            }
                            // The contra account is prefixed according to its own type (Bal
                            // Account Type), not the row's Source Type.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (bu.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    bu.AltGegenkonto = faktoren.Praefix_Debitor + bu.AltGegenkonto;
                                }
                                else if (bu.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    bu.AltGegenkonto = faktoren.Praefix_Kreditor + bu.AltGegenkonto;
                                }
                            }

                            double zz;
                            if (double.TryParse(bu.AltGegenkonto, out zz))
                            {
                                bu.AltGegenkonto = zz.ToString();
                            }


                            // If the contra account is rejected, it is copied into AltKonto and
                            // KONTO, so the hint list shows the contra account that failed.
                            bu.GEGENKONTO = bu.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk).ToString();
                            if (bu.Abgelehnt)
                            {
                                bu.AltKonto = bu.AltGegenkonto;
                                bu.KONTO = bu.GEGENKONTO;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                line = reader.ReadLine();
                                continue;
                            }

                        }

                        #region TEST_NEU
                        int Dict_Buchungen_Sachkonten_Systemgeneriert;
                        // The system-created flag is passed through unchanged in BU_FREIESFELD11.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("System-Created Entry", out Dict_Buchungen_Sachkonten_Systemgeneriert))
                        {
                            bu.BU_FREIESFELD11 = zeile[Dict_Buchungen_Sachkonten_Systemgeneriert].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        int Dict_Buchungen_Sachkonten_BetragSoll;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Debit Amount", out Dict_Buchungen_Sachkonten_BetragSoll))
                        {
                            bu.BetragSoll = Convert.ToDouble(zeile[Dict_Buchungen_Sachkonten_BetragSoll].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Sachkonten_BetragHaben;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Credit Amount", out Dict_Buchungen_Sachkonten_BetragHaben))
                        {
                            bu.BetragHaben = Convert.ToDouble(zeile[Dict_Buchungen_Sachkonten_BetragHaben].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Sachkonten_Umsatz;
                        // Without an "Amount" column, the amount is debit minus credit rounded to
                        // cents: 150 and 0 give 150.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Amount", out Dict_Buchungen_Sachkonten_Umsatz))
                        {
                            bu.BETRAG = Convert.ToDouble(zeile[Dict_Buchungen_Sachkonten_Umsatz].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        else
                        {
                            bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                        }

                        // A posting whose account or contra account equals one of Neu_Skr_Sv_Sach,
                        // Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred gets BUCHUNGSSL "7" and copies its
                        // amount to BetragSaldovortrag. All others get "4".
                        if (Convert.ToInt64(bu.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            bu.BUCHUNGSSL = "7";
                            bu.BetragSaldovortrag = bu.BETRAG;
                        }
                        else if (Convert.ToInt64(bu.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            bu.BUCHUNGSSL = "7";
                            bu.BetragSaldovortrag = bu.BETRAG;
                        }
                        else if (Convert.ToInt64(bu.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            bu.BUCHUNGSSL = "7";
                            bu.BetragSaldovortrag = bu.BETRAG;
                        }
                        else
                        {
                            bu.BUCHUNGSSL = "4";
                        }

                        // The rebuilt posting date is appended, so transaction 4711 on 5 March
                        // 2020 sorts as "4711_5.03.2020".
                        bu.SortNumber = bu.SortNumber + "_" + bu.BUCHUNGSDATUMTAG;
                        liste_Pos.Add(bu);

                        #endregion

                    }
                    catch (Exception ex)
                    {
                        // ErrorResult "OK" moves on to the next row. Any other answer returns
                        // before the hand-off, so none of the collected postings reach
                        // Buchungen_Einzeln_BSL4.
                        if (bu.ErrorResult(ex, Datensatz).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }

                    }
                    line = reader.ReadLine();
                }
            }
            // Reached only after the whole file has been read. The collected postings are passed
            // on in one batch.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(liste_Pos, faktoren);

        }

        /// <summary>
        /// Reads custledgerentry.txt row by row and adds one Buchung per non-zero entry straight to
        /// ListeBuchung. The customer number becomes the account without mapping, prefixed only
        /// while faktoren.Praefix_Personen_Voranstellen is true.
        /// An empty contra account falls back to Neu_Skr_VerrechnungsKonto, and every entry gets
        /// BUCHUNGSSL "4".
        /// </summary>
        private void Buchungen_Debitoren_9090(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo Deutsch = CultureInfo.CreateSpecificCulture("de-DE");
            StringReader SR;

            int Datensatz = 0;

            // Rows are read until the end of the file or the first empty row, with the same
            // quoted/unquoted parse fallback as the G/L reader.
            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();

                while (!string.IsNullOrEmpty(line))
                {
                    Datensatz++;

                    Buchung bu = new Buchung();
                    Unterkonto uk = new Unterkonto();
                    string[] zeile;

                    try
                    {

                        SR = new StringReader(line);
                        TextFieldParser tfp = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };
                        zeile = tfp.ReadFields();
                        tfp.Dispose();
                        SR.Dispose();
                        SR = null;



                    }
                    catch (Exception)
                    {
                        SR = new StringReader(line);
                        TextFieldParser tfp2 = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };
                        zeile = tfp2.ReadFields();
                        tfp2.Dispose();
                        SR.Dispose();
                        SR = null;

                    }
                    try
                    {
                        #region Buchungen Debitoren

                        bu.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int Dict_Buchungen_Debitoren_Anlagen_Kontonr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Bal Account Type", out Dict_Buchungen_Debitoren_Anlagen_Kontonr))
                        {
                            bu.BU_FREIESFELD13 = zeile[Dict_Buchungen_Debitoren_Anlagen_Kontonr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Entries whose contra account type reads "anlage" are excluded, as in
                            // the G/L ledger.
                            if (bu.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Debitoren_Belegdatum;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Posting Date", out Dict_Buchungen_Debitoren_Belegdatum))
                        {
                            bu.BUCHUNGSDATUMTAG = zeile[Dict_Buchungen_Debitoren_Belegdatum].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            bu.BuchungsDatumTag_Pruefung(bu.BUCHUNGSDATUMTAG, faktoren);
                            DateTime hamburg;
                            // An unparsable posting date skips the entry. A valid one is rebuilt
                            // as "d.MM.yyyy" before the fiscal month is calculated.
                            if (DateTime.TryParse(bu.BUCHUNGSDATUMTAG, out hamburg))
                            {
                                string neuerTag = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string neuerMonat = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (neuerMonat.Length == 2)
                                {
                                    neuerMonat = "0" + neuerMonat;
                                }
                                string neuerJahr = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BUCHUNGSDATUMTAG = neuerTag + neuerMonat + neuerJahr;

                                bu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat
                                    (faktoren.Wj_Beginn, bu.BUCHUNGSDATUMTAG);
                                bu.KaldenderJahrMonat = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month).ToString();
                                bu.KaldenderJahrJahr = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year).ToString();

                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Debitoren_Buchungsnummer;
                        // Entries without a transaction number column are skipped, keeping the
                        // rule shared by all ledger readers.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Transaction No", out Dict_Buchungen_Debitoren_Buchungsnummer))
                        {
                            bu.SortNumber = zeile[Dict_Buchungen_Debitoren_Buchungsnummer].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Debitoren_Debitor;
                        // Rows without a customer number are skipped. A numeric number loses its
                        // leading zeros and is used directly as KONTO.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Customer No", out Dict_Buchungen_Debitoren_Debitor))
                        {
                            bu.AltKonto = zeile[Dict_Buchungen_Debitoren_Debitor].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(bu.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                bu.AltKonto = faktoren.Praefix_Debitor + bu.AltKonto;
                            }
                            double zaehl;
                            if (double.TryParse(bu.AltKonto, out zaehl))
                            {
                                bu.AltKonto = zaehl.ToString();
                                bu.KONTO = bu.AltKonto;
                            }

                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Debitoren_Belegdatum_2;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Document Date", out Dict_Buchungen_Debitoren_Belegdatum_2))
                        {
                            bu.BELEGDATUM = zeile[Dict_Buchungen_Debitoren_Belegdatum_2].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            DateTime hamburg;
                            if (!(DateTime.TryParse(bu.BELEGDATUM, out hamburg)))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            // The document date is rebuilt with both day and month padded, e.g.
                            // "05.03.2020", before BelegdatumsPruefung_ohne_BuchungsdatumTag
                            // checks it.
                            string neuerTag = Convert.ToDateTime(bu.BELEGDATUM).Day.ToString() + ".";
                            if (neuerTag.Length == 2)
                            {
                                neuerTag = "0" + neuerTag;
                            }
                            string neuerMonat = Convert.ToDateTime(bu.BELEGDATUM).Month.ToString() + ".";
                            if (neuerMonat.Length == 2)
                            {
                                neuerMonat = "0" + neuerMonat;
                            }
                            string neuerJahr = Convert.ToDateTime(bu.BELEGDATUM).Year.ToString();
                            bu.BELEGDATUM = neuerTag + neuerMonat + neuerJahr;
                            bu.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                        }

                        int Diet_Buchungen_Debitoren_Belegnr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Document No", out Diet_Buchungen_Debitoren_Belegnr))
                        {
                            bu.BELEGNR = zeile[Diet_Buchungen_Debitoren_Belegnr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        int Dict_Buchungen_Debitoren_Buchungstext;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Description", out Dict_Buchungen_Debitoren_Buchungstext))
                        {
                            bu.BUCHUNGSTEXT = zeile[Dict_Buchungen_Debitoren_Buchungstext].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        int Dict_Buchungen_Debitoren_Gegenkonto;
                        // BU_FREIESFELD1 keeps the source contra account. An empty one is replaced
                        // in both fields by Neu_Skr_VerrechnungsKonto, so every entry gets a
                        // contra account.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Bal Account No", out Dict_Buchungen_Debitoren_Gegenkonto))
                        {
                            bu.BU_FREIESFELD1 = zeile[Dict_Buchungen_Debitoren_Gegenkonto].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            bu.AltGegenkonto = bu.BU_FREIESFELD1;
                            if (string.IsNullOrEmpty(bu.AltGegenkonto))
                            {
                                bu.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                bu.BU_FREIESFELD1 = bu.AltGegenkonto;
                            }
                        }

                        int Dict_Buchungen_Debitoren_BetragSoll;
                        // The local-currency columns "(LCY)" are used, parsed with German number
                        // rules.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Debit Amount (LCY)", out Dict_Buchungen_Debitoren_BetragSoll))
                        {
                            bu.BetragSoll = Convert.ToDouble(zeile[Dict_Buchungen_Debitoren_BetragSoll].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Debitoren_BetragHaben;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Credit Amount (LCY)", out Dict_Buchungen_Debitoren_BetragHaben))
                        {
                            bu.BetragHaben = Convert.ToDouble(zeile[Dict_Buchungen_Debitoren_BetragHaben].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Debitoren_Umsatz;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Amount (LCY)", out Dict_Buchungen_Debitoren_Umsatz))
                        {
                            bu.BETRAG = Convert.ToDouble(zeile[Dict_Buchungen_Debitoren_Umsatz].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        else
                        {
                            bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                        }

                        bu.BUCHUNGSSL = "4";
                        // Zero amounts are dropped before KontenblattGegenkonto, so they never
                        // reach ListeBuchung.
                        if (bu.BETRAG == 0) { line = reader.ReadLine(); continue; }
                        // The contra account must be numeric. A value such as "BANK1" throws in
                        // Convert.ToInt64 and is handled by ErrorResult.
                        bu.KontenblattGegenkonto(Convert.ToInt64(bu.AltGegenkonto), bu.BETRAG, faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(bu);
                        #endregion

                    }
                    catch (Exception ex)
                    {
                        // "OK" from ErrorResult skips the entry. Any other answer stops reading,
                        // but postings already added to ListeBuchung stay.
                        if (bu.ErrorResult(ex, Datensatz).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }

                    }
                    line = reader.ReadLine();
                }
            }

        }

        /// <summary>
        /// Reads vendorledgerentry.txt the same way Buchungen_Debitoren_9090 reads the customer
        /// ledger. It takes the account from "Vendor No" and adds each non-zero entry with
        /// BUCHUNGSSL "4" to ListeBuchung.
        /// </summary>
        private void Buchungen_Kreditoren_9090(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo Deutsch = CultureInfo.CreateSpecificCulture("de-DE");
            StringReader SR;

            int Datensatz = 0;

            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();

                while (!string.IsNullOrEmpty(line))
                {
                    Datensatz++;

                    Buchung bu = new Buchung();
                    Unterkonto uk = new Unterkonto();
                    string[] zeile;

                    try
                    {
                        SR = new StringReader(line);
                        TextFieldParser tfp = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };
                        zeile = tfp.ReadFields();
                        tfp.Dispose();
                        SR.Dispose();
                        SR = null;

                    }
                    catch (Exception)
                    {
                        SR = new StringReader(line);
                        TextFieldParser tfp2 = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };
                        zeile = tfp2.ReadFields();
                        tfp2.Dispose();
                        SR.Dispose();
                        SR = null;
                    }
                    try
                    {
                        #region Buchungen Kreditoren

                        bu.MANDANT = faktoren.Mandant_Nummer_Neu;


                        int Dict_Buchungen_Kreditoren_Anlagen_Kontonr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Bal Account Type", out Dict_Buchungen_Kreditoren_Anlagen_Kontonr))
                        {
                            bu.BU_FREIESFELD13 = zeile[Dict_Buchungen_Kreditoren_Anlagen_Kontonr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (bu.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Kreditoren_Belegdatum;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Posting Date", out Dict_Buchungen_Kreditoren_Belegdatum))
                        {
                            bu.BUCHUNGSDATUMTAG = zeile[Dict_Buchungen_Kreditoren_Belegdatum].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            bu.BuchungsDatumTag_Pruefung(bu.BUCHUNGSDATUMTAG, faktoren);
                            DateTime hamburg;
                            if (DateTime.TryParse(bu.BUCHUNGSDATUMTAG, out hamburg))
                            {
                                string neuerTag = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string neuerMonat = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (neuerMonat.Length == 2)
                                {
                                    neuerMonat = "0" + neuerMonat;
                                }
                                string neuerJahr = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BUCHUNGSDATUMTAG = neuerTag + neuerMonat + neuerJahr;

                                bu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat
                                    (faktoren.Wj_Beginn, bu.BUCHUNGSDATUMTAG);
                                bu.KaldenderJahrMonat = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month).ToString();
                                bu.KaldenderJahrJahr = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year).ToString();

                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Kreditoren_Buchungsnummer;

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Transaction No", out Dict_Buchungen_Kreditoren_Buchungsnummer))
                        {//Jede Zeile hat Buchungsnummer
                            bu.SortNumber = zeile[Dict_Buchungen_Kreditoren_Buchungsnummer].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Kreditoren_Debitor;
                        // Rows without a vendor number are skipped. A numeric one loses its
                        // leading zeros and becomes KONTO unchanged.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Vendor No", out Dict_Buchungen_Kreditoren_Debitor))
                        {
                            bu.AltKonto = zeile[Dict_Buchungen_Kreditoren_Debitor].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(bu.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                bu.AltKonto = faktoren.Praefix_Kreditor + bu.AltKonto;
                            }
                            double zaehl;
                            if (double.TryParse(bu.AltKonto, out zaehl))
                            {
                                bu.AltKonto = zaehl.ToString();
                                bu.KONTO = bu.AltKonto;
                            }

                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Kreditoren_Belegdatum_2;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Document Date", out Dict_Buchungen_Kreditoren_Belegdatum_2))
                        {
                            bu.BELEGDATUM = zeile[Dict_Buchungen_Kreditoren_Belegdatum_2].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            DateTime hamburg;
                            if (!(DateTime.TryParse(bu.BELEGDATUM, out hamburg)))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            string neuerTag = Convert.ToDateTime(bu.BELEGDATUM).Day.ToString() + ".";
                            if (neuerTag.Length == 2)
                            {
                                neuerTag = "0" + neuerTag;
                            }
                            string neuerMonat = Convert.ToDateTime(bu.BELEGDATUM).Month.ToString() + ".";
                            if (neuerMonat.Length == 2)
                            {
                                neuerMonat = "0" + neuerMonat;
                            }
                            string neuerJahr = Convert.ToDateTime(bu.BELEGDATUM).Year.ToString();
                            bu.BELEGDATUM = neuerTag + neuerMonat + neuerJahr;
                            bu.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                        }



                        int Diet_Buchungen_Kreditoren_Belegnr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Document No", out Diet_Buchungen_Kreditoren_Belegnr))
                        {
                            bu.BELEGNR = zeile[Diet_Buchungen_Kreditoren_Belegnr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        int Dict_Buchungen_Kreditoren_Buchungstext;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Description", out Dict_Buchungen_Kreditoren_Buchungstext))
                        {
                            bu.BUCHUNGSTEXT = zeile[Dict_Buchungen_Kreditoren_Buchungstext].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        int Dict_Buchungen_Kreditoren_Gegenkonto;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Bal Account No", out Dict_Buchungen_Kreditoren_Gegenkonto))
                        {
                            // An empty contra account falls back to Neu_Skr_VerrechnungsKonto, and
                            // BU_FREIESFELD1 records what was used.
                            bu.BU_FREIESFELD1 = zeile[Dict_Buchungen_Kreditoren_Gegenkonto].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            bu.AltGegenkonto = bu.BU_FREIESFELD1;
                            if (string.IsNullOrEmpty(bu.AltGegenkonto))
                            {
                                bu.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                bu.BU_FREIESFELD1 = bu.AltGegenkonto;
                            }
                        }

                        int Dict_Buchungen_Kreditoren_BetragSoll;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Debit Amount (LCY)", out Dict_Buchungen_Kreditoren_BetragSoll))
                        {
                            bu.BetragSoll = Convert.ToDouble(zeile[Dict_Buchungen_Kreditoren_BetragSoll].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Kreditoren_BetragHaben;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Credit Amount (LCY)", out Dict_Buchungen_Kreditoren_BetragHaben))
                        {
                            bu.BetragHaben = Convert.ToDouble(zeile[Dict_Buchungen_Kreditoren_BetragHaben].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Kreditoren_Umsatz;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Amount (LCY)", out Dict_Buchungen_Kreditoren_Umsatz))
                        {
                            bu.BETRAG = Convert.ToDouble(zeile[Dict_Buchungen_Kreditoren_Umsatz].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        else
                        {
                            bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                        }
                        bu.BUCHUNGSSL = "4";

                        // Zero-amount vendor entries are dropped, as in the customer ledger.
                        if (bu.BETRAG == 0) { line = reader.ReadLine(); continue; }
                        bu.KontenblattGegenkonto(Convert.ToInt64(bu.AltGegenkonto), bu.BETRAG, faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(bu);

                        #endregion

                    }
                    catch (Exception ex)
                    {
                        if (bu.ErrorResult(ex, Datensatz).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }

                    }
                    line = reader.ReadLine();
                }
            }

        }

        /// <summary>
        /// Reads glentry.txt into ListeBuchung. Unlike Buchungen_Sachkonten_Only_Bsl4, rows for
        /// accounts on the skip list are dropped rather than moved to a person account. Contra
        /// accounts get no prefix, an empty contra account falls back to Neu_Skr_VerrechnungsKonto,
        /// zero amounts are dropped, and every posting gets BUCHUNGSSL "4".
        /// </summary>
        private void Buchungen_Sachkonten_9090(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo Deutsch = CultureInfo.CreateSpecificCulture("de-DE");
            StringReader SR;

            int Datensatz = 0;

            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();

                while (!string.IsNullOrEmpty(line))
                {
                    Datensatz++;
                    Buchung bu = new Buchung();
                    Unterkonto uk = new Unterkonto();

                    string[] zeile;

                    try
                    {

                        SR = new StringReader(line);
                        TextFieldParser tfp = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };
                        zeile = tfp.ReadFields();
                        tfp.Dispose();
                        SR.Dispose();
                        SR = null;

                    }
                    catch (Exception)
                    {
                        SR = new StringReader(line);
                        TextFieldParser tfp2 = new TextFieldParser(SR)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };
                        zeile = tfp2.ReadFields();
                        tfp2.Dispose();
                        SR.Dispose();
                        SR = null;

                    }
                    try
                    {
                        #region Buchungen Sachkonten

                        bu.MANDANT = faktoren.Mandant_Nummer_Neu;


                        int Dict_Buchungen_Sachkonten_Anlagen_Kontonr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account Type", out Dict_Buchungen_Sachkonten_Anlagen_Kontonr))
                        {
                            bu.BU_FREIESFELD13 = zeile[Dict_Buchungen_Sachkonten_Anlagen_Kontonr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (bu.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Sachkonten_Belegdatum;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Posting Date", out Dict_Buchungen_Sachkonten_Belegdatum))
                        {
                            bu.BUCHUNGSDATUMTAG = zeile[Dict_Buchungen_Sachkonten_Belegdatum].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            bu.BuchungsDatumTag_Pruefung(bu.BUCHUNGSDATUMTAG, faktoren);
                            DateTime hamburg;
                            // Only parsable posting dates go on. The rebuilt "d.MM.yyyy" form
                            // feeds the fiscal and calendar month fields.
                            if (DateTime.TryParse(bu.BUCHUNGSDATUMTAG, out hamburg))
                            {
                                string neuerTag = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string neuerMonat = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (neuerMonat.Length == 2)
                                {
                                    neuerMonat = "0" + neuerMonat;
                                }
                                string neuerJahr = Convert.ToDateTime(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BUCHUNGSDATUMTAG = neuerTag + neuerMonat + neuerJahr;

                                bu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat
                                    (faktoren.Wj_Beginn, bu.BUCHUNGSDATUMTAG);
                                bu.KaldenderJahrMonat = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month).ToString();
                                bu.KaldenderJahrJahr = (DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year).ToString();

                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        int Dict_Buchungen_Sachkonten_Herkunftskennzeichen;
                        // Source Type is stored in Herkunftskz only. This reader does not use the
                        // source number.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Source Type", out Dict_Buchungen_Sachkonten_Herkunftskennzeichen))
                        {
                            bu.Herkunftskz = zeile[Dict_Buchungen_Sachkonten_Herkunftskennzeichen].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        }

                        int Dict_Buchungen_Sachkonten_Buchungsnummer;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaction No", out Dict_Buchungen_Sachkonten_Buchungsnummer))
                        {
                            bu.SortNumber = zeile[Dict_Buchungen_Sachkonten_Buchungsnummer].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Sachkonten_SachkontoNr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("G/L Account No", out Dict_Buchungen_Sachkonten_SachkontoNr))
                        {
                            bu.AltKonto = zeile[Dict_Buchungen_Sachkonten_SachkontoNr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(bu.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                            double x;
                            if (double.TryParse(bu.AltKonto, out x))
                            {
                                bu.AltKonto = x.ToString();
                            }
                            bool SkipKonto = false;
                            double Zahl;
                            if (double.TryParse(bu.AltKonto, out Zahl))
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                            }
                            else
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                            }
                            // Accounts on the skip list are dropped here without a hint entry and
                            // without a person-account substitute.
                            if (SkipKonto)
                            {
                                line = reader.ReadLine();
                                continue;

                            }
                            else
                            {
                                // Ermitteln_Konto maps the old G/L account. A rejected account
                                // goes to the hint list instead of ListeBuchung.
                                bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                                if (bu.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                        }

                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        int Dict_Buchungen_Sachkonten_Belegdatum_2;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document Date", out Dict_Buchungen_Sachkonten_Belegdatum_2))
                        {
                            bu.BELEGDATUM = zeile[Dict_Buchungen_Sachkonten_Belegdatum_2].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            DateTime hamburg;
                            if (!(DateTime.TryParse(bu.BELEGDATUM, out hamburg)))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            string neuerTag = Convert.ToDateTime(bu.BELEGDATUM).Day.ToString() + ".";
                            if (neuerTag.Length == 2)
                            {
                                neuerTag = "0" + neuerTag;
                            }
                            string neuerMonat = Convert.ToDateTime(bu.BELEGDATUM).Month.ToString() + ".";
                            if (neuerMonat.Length == 2)
                            {
                                neuerMonat = "0" + neuerMonat;
                            }
                            string neuerJahr = Convert.ToDateTime(bu.BELEGDATUM).Year.ToString();
                            bu.BELEGDATUM = neuerTag + neuerMonat + neuerJahr;
                            bu.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                        }


                        int Diet_Buchungen_Sachkonten_Belegnr;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document No", out Diet_Buchungen_Sachkonten_Belegnr))
                        {
                            bu.BELEGNR = zeile[Diet_Buchungen_Sachkonten_Belegnr].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        int Dict_Buchungen_Sachkonten_Belegnr2;
                        // The external document number is kept in BELEGNR2, with semicolons turned
                        // into "-".
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("External Document No", out Dict_Buchungen_Sachkonten_Belegnr2))
                        {
                            bu.BELEGNR2 = zeile[Dict_Buchungen_Sachkonten_Belegnr2].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        int Dict_Buchungen_Sachkonten_Buchungstext;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Description", out Dict_Buchungen_Sachkonten_Buchungstext))
                        {
                            bu.BUCHUNGSTEXT = zeile[Dict_Buchungen_Sachkonten_Buchungstext].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        int Dict_Buchungen_Sachkonten_Gegenkonto;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account No", out Dict_Buchungen_Sachkonten_Gegenkonto))
                        {
                            // "DIVERSE" becomes "0". Only an empty contra account is replaced by
                            // Neu_Skr_VerrechnungsKonto.
                            bu.BU_FREIESFELD1 = zeile[Dict_Buchungen_Sachkonten_Gegenkonto].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            bu.AltGegenkonto = bu.BU_FREIESFELD1;
                            if (string.IsNullOrEmpty(bu.AltGegenkonto))
                            {
                                bu.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                bu.BU_FREIESFELD1 = bu.AltGegenkonto;
                            }
                        }
                        int Dict_Buchungen_Sachkonten_Systemgeneriert;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("System-Created Entry", out Dict_Buchungen_Sachkonten_Systemgeneriert))
                        {
                            bu.BU_FREIESFELD11 = zeile[Dict_Buchungen_Sachkonten_Systemgeneriert].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        int Dict_Buchungen_Sachkonten_BetragSoll;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Debit Amount", out Dict_Buchungen_Sachkonten_BetragSoll))
                        {
                            bu.BetragSoll = Convert.ToDouble(zeile[Dict_Buchungen_Sachkonten_BetragSoll].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Sachkonten_BetragHaben;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Credit Amount", out Dict_Buchungen_Sachkonten_BetragHaben))
                        {
                            bu.BetragHaben = Convert.ToDouble(zeile[Dict_Buchungen_Sachkonten_BetragHaben].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        int Dict_Buchungen_Sachkonten_Umsatz;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Amount", out Dict_Buchungen_Sachkonten_Umsatz))
                        {
                            bu.BETRAG = Convert.ToDouble(zeile[Dict_Buchungen_Sachkonten_Umsatz].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), Deutsch);
                        }
                        else
                        {
                            // Without "Amount", debit minus credit is used: 0 and 75,5 give -75.5.
                            bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                        }

                        bu.BUCHUNGSSL = "4";
                        // Zero amounts are left out before the contra-account step.
                        if (bu.BETRAG == 0) { line = reader.ReadLine(); continue; }
                        // KontenblattGegenkonto needs a numeric contra account. Anything else
                        // throws and goes to ErrorResult for this row.
                        bu.KontenblattGegenkonto(Convert.ToInt64(bu.AltGegenkonto), bu.BETRAG, faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(bu);
                        #endregion

                    }
                    catch (Exception ex)
                    {
                        if (bu.ErrorResult(ex, Datensatz).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }

                    }
                    line = reader.ReadLine();
                }
            }

        }

    }
}
