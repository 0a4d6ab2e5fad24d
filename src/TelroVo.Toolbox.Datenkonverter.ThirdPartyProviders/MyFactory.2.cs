/*
 * Turns an export folder of semicolon-separated CSV files plus an index.xml into the toolbox's
 * client master record, account master lists and single bookings. CanConvert recognizes such a
 * folder by its file names. MandantenstammAusWirtschaftsjahr reads the client's name, place and
 * business-year dates from index.xml and collects account-number lengths from the
 * impersonal-account, customer and supplier files. DatenEinlesen then finds the selected CSVs
 * under faktoren.Path_Import, extends the old chart's skip list and imports addresses, customers,
 * suppliers, impersonal accounts and finally bookings, in that order. The field Dict_Adressen
 * carries address data from the first of these import steps into the customer and supplier steps.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Nearly all provider properties below return constants, so this provider's checkbox, prefix
    /// and feature settings are fixed in code. Only cbx_Aufbereitung_Enabled, Automatically,
    /// Buchungskreisverwaltung and encoding have setters and hold state.
    /// </summary>
    internal class MyFactory : IThirdPartyProvider
    {
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Automatically { get; set; }
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool Buchungskreisverwaltung { get; set; }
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
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return true; } }
        /// <summary>
        /// Prefix handling is fixed to replacing rather than prepending: the replace pair is
        /// checked and enabled, and the prepend pair is neither.
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked { get { return true; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return true; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        /// <summary>
        /// The debitor and creditor prefix values exposed here are the constants 1 and 7. The
        /// import code below reads its prefixes from Faktoren.Praefix_Debitor and
        /// Faktoren.Praefix_Kreditor, not from these properties.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 1; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }
        /// <summary>
        /// The class does not override ToString, so this returns the namespace-qualified type name,
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.MyFactory. Split('.').Last() further
        /// down reduces it to "MyFactory".
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }
        /// <summary>
        /// Defaults to UTF-8. It is passed to every File.ReadAllLines and PrepareData call in this
        /// class, so changing it before an import changes how all of the CSV files are decoded.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;
        #region Dictionarys das sind die Pflicht Dateien für die Aufbereitung
        /// <summary>
        /// Maps the raw column-0 text of addresses.csv to its parsed record. AdressStamm fills it,
        /// and DebitorenStamm and KreditorenStamm look records up by their own raw column-1 text.
        /// Nothing in this class clears it, so entries from an earlier import on the same instance
        /// remain.
        /// </summary>
        Dictionary<string, Personenkonto> Dict_Adressen = new Dictionary<string, Personenkonto>();
        #endregion
        /// <summary>
        /// Works on file names only and never opens a file. It returns true only when the list has
        /// a name containing booking.csv, a name containing impersonalaccount.csv and a name equal
        /// to index.xml, all compared in lower case. For example, {"Booking.CSV",
        /// "ImpersonalAccount.csv", "INDEX.XML"} gives true. A list without an exact index.xml
        /// gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string sExport_Buchungen = "booking.csv";
            string sEport_Sachkonten = "impersonalaccount.csv";
            string sEport_Index = "index.xml";
            bool b_Buchungen = false;
            bool b_Sachkonten = false;
            bool b_Index = false;
            foreach (string datei in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(datei);
                // Contains lets names such as export_booking.csv match as well. bookingdetails.csv
                // does not match, because "booking" there is followed by "details" and not by
                // ".csv".
                if (fi.Name.ToLower().Contains(sExport_Buchungen))
                {
                    b_Buchungen = true;
                }
                if (fi.Name.ToLower().Contains(sEport_Sachkonten))
                {
                    b_Sachkonten = true;
                }
                // Equals here, unlike the two Contains checks above, so a name such as
                // old_index.xml or index.xml.bak does not count.
                if (fi.Name.ToLower().Equals(sEport_Index))
                {
                    b_Index = true;
                }
            }
            // The non-short-circuit & gives the same result as && here, since all three operands
            // are plain locals.
            return (b_Buchungen & b_Sachkonten & b_Index) ? true : false;
        }
        public List<string> EmbeddedProvider()
        {
            List<string> results = new List<string>();
            results.Add("MyFactory");
            return results;
        }
        /// <summary>
        /// Returns true only when ProviderName equals "MyFactory" exactly. String == is an ordinal,
        /// case-sensitive comparison, so "myfactory" gives false.
        /// </summary>
        public bool SetControls(String ProviderName)
        {
            bool results = false;
            List<string> MyProvider = EmbeddedProvider();
            foreach (string p in MyProvider)
            {
                if (p == ProviderName)
                {
                    results = true;
                    break;
                }
            }
            return results;
        }
        /// <summary>
        /// Fills a single Mandantenstamm ms step by step and wraps it in a list. Every normal
        /// return adds ms exactly once, so a returned list always holds one entry. On the failure
        /// paths ms.Result is false or Mandantennummer is emptied. Only the value "manuell" in
        /// ErkennungArt runs the manual recognition check.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenliste = new List<Mandantenstamm>();
            List<string> ListeSort = new List<string>();
            FileInfo fi;
            Mandantenstamm ms = new Mandantenstamm();
            //Für die Ermittelung der Personenkonten Länge
            List<string> all_Kunden = new List<string>();
            List<string> all_Lief = new List<string>();
            List<int> pTempList = new List<int>();
            List<int> pTempListSachkonten = new List<int>();
            List<int> pTempListPersonenkonten = new List<int>();
            // FremdanbieterCheckManuell receives ms, and ms.Result is read afterwards as its
            // outcome. Any other ErkennungArt sets Result to true and goes straight to reading the
            // folder.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, ms);
            }
            else
            {
                ms.Result = true;
            }
            if (!ms.Result)
            {
                // After a failed manual check, the early return with an emptied client number
                // happens only when ErrorResult yields "OK". Otherwise control falls through to
                // the end of the method, and ms is returned with the fields the check left on it.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    ms.Mandantennummer = string.Empty;
                    mandantenliste.Add(ms);
                    return mandantenliste;
                }
            }
            else 
            {
                // Überprüfung auf nur ein Wirtschaftsjahr
                List<string> all_Index = new List<string>();
                // Searches every subdirectory for files matching index_xml*.txt. ToLower on the
                // literal changes nothing because it is already lower case. Zero or one match
                // passes, and two or more end the method here with Result false.
                all_Index = Directory.EnumerateFiles(PathZeitraum, "index_xml*.txt".ToLower(), searchOption: System.IO.SearchOption.AllDirectories).ToList();
                if (all_Index.Count > 1)
                {
                    // Error_AnzahlJahre_Result is called with the number of files found and the
                    // short provider name "MyFactory". Its return value is only converted to a
                    // string.
                    string s_Error = ms.Error_AnzahlJahre_Result(all_Index.Count, NameDerKlasse.Split('.').Last()).ToString();
                    all_Index.Clear();
                    ms.Mandantennummer = string.Empty;
                    ms.Result = false;
                    mandantenliste.Add(ms);
                    return mandantenliste;
                }
                //Mandant aus der index.xml
                foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), searchOption: System.IO.SearchOption.AllDirectories))
                {
                    // This loop has no try around it. Every index.xml below PathZeitraum is loaded
                    // in turn and overwrites the fields on ms, so when there are several, the last
                    // one enumerated supplies name and place. A malformed file throws out of the
                    // method.
                    fi = new FileInfo(file);
                    string Zeitraum = fi.Directory.Name;
                    List<string> all_co = new List<string>();
                    XmlDocument document_co = new XmlDocument();
                    document_co.Load(fi.FullName);
                    // Taking InnerXml and removing every '/' turns closing tags such as </Name>
                    // into <Name>. The split on <Name>, <Location> and <Comment> then leaves the
                    // name at index 1 and the location at index 3. For example, <Name>A &amp;
                    // B</Name><Location>Köln</Location> splits into "", "A &amp; B", "", "Köln",
                    // "". Any '/' inside the text itself is removed as well.
                    XmlNodeList HostNodes_co = document_co.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (int i_co = 0; i_co < HostNodes_co.Count; i_co++)
                    {
                        all_co.Add(HostNodes_co[i_co].InnerXml.Replace("/", ""));
                    }
                    for (int ii_co = 0; ii_co < all_co.Count; ii_co++)
                    {
                        string[] Trenner = { "<Name>", "<Location>", "<Comment>" };
                        string[] Anbieter = all_co[ii_co].Split(Trenner, StringSplitOptions.None);
                        string s_Mandant = string.Empty;
                        string s_Ort = string.Empty;
                        // InnerXml keeps entities escaped, so "&amp;" would otherwise remain
                        // literally in the client name.
                        s_Mandant = Anbieter[1].Replace("&amp;", "und"); ;
                        // Index 3 exists only when Name and Location both occur in that order.
                        // Otherwise IndexOutOfRangeException is thrown, and nothing in this loop
                        // catches it.
                        s_Ort = Anbieter[3];
                        // If index.xml holds several DataSupplier elements, each one overwrites
                        // these fields, so the last element wins.
                        ms.Name1 = s_Mandant;
                        ms.Kurzbezeichnung = s_Mandant;
                        ms.Ort = s_Ort;
                        ms.PathOriginalFibu = fi.DirectoryName;
                        ms.Provider = NameDerKlasse.Split('.').Last();
                        ms.Result = true;
                    }
                }
                //Wirtschaftsjahr aus der index.xml
                try
                {
                    // This is a second pass over the same index.xml files, this time for the
                    // business-year period. Any exception not caught inside ends up in the outer
                    // catch, which shows a message and lets the method continue to the
                    // account-length section. Year fields set before the exception stay on ms.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), searchOption: System.IO.SearchOption.AllDirectories))
                    {
                        List<string> thumbs = new List<string>();
                        fi = new FileInfo(file);
                        ms.PathOriginalFibu = fi.DirectoryName;
                        XmlDocument document = new XmlDocument();
                        try
                        {
                            document.Load(fi.FullName);
                            // Collects the text of every URL element at any depth and sorts the
                            // list with the default string comparer. A load failure is swallowed
                            // here and leaves the list empty, so no period is found for that file.
                            XmlNodeList HostNodes = document.DocumentElement.GetElementsByTagName("URL");
                            for (int i = 0; i < HostNodes.Count; i++)
                            {
                                thumbs.Add(HostNodes[i].InnerXml);
                            }
                            thumbs = thumbs.OrderBy(q => q).ToList();
                        }
                        catch (Exception) { }
                        Zeitraum newZeitraum = new Zeitraum();
                        List<Zeitraum> Etiketts = new List<Zeitraum>();
                        //Zeitraum
                        XmlDocument doc = new XmlDocument();
                        // The same file is loaded a second time and queried by XPath.
                        // //Media//Table selects every Table element at any depth below any Media
                        // element.
                        doc.Load(fi.FullName);
                        XmlNodeList nodeList = doc.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            // For each sorted URL, every Table whose URL child has the same text
                            // contributes at most one period: the first Validity child that has
                            // both From and To. A Table without a URL child makes SelectSingleNode
                            // return null, and the resulting exception ends the whole scan of this
                            // file with whatever was collected so far.
                            for (int i = 0; i < thumbs.Count; i++)
                            {
                                foreach (XmlNode n in nodeList)
                                {
                                    if ((n.SelectSingleNode("URL").InnerText ?? "") == (thumbs[i] ?? ""))
                                    {
                                        
                                        XmlNode Validity = n.SelectSingleNode("Validity");
                                        if (Validity != null)
                                        {
                                            try
                                            {
                                                foreach (XmlNode hNode in Validity.ChildNodes)
                                                {
                                                    // A child missing From or To throws on InnerText and
                                                    // is skipped by the continue. The break after the
                                                    // first successful Add limits each Table to one
                                                    // entry in Etiketts.
                                                    newZeitraum = new Zeitraum();
                                                    newZeitraum.Datei = thumbs[i];
                                                    try
                                                    {
                                                        newZeitraum.Anfang = hNode.SelectSingleNode("From").InnerText;
                                                        newZeitraum.Ende = hNode.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }
                                                    Etiketts.Add(newZeitraum);
                                                    break;
                                                }
                                            }
                                            catch (Exception) { }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception) { }
                        List<string> LZeitraum = new List<string>();
                        // Only the first collected period is used. It comes from the
                        // alphabetically first URL whose Table has a usable Validity. When nothing
                        // was collected, the business-year fields on ms stay unset.
                        if (Etiketts.Count > 0)
                        {
                            foreach (Zeitraum pB in Etiketts)
                            {
                                LZeitraum.Add(pB.Anfang + ";" + pB.Ende);
                                break;
                            }
                            string[] wert2 = LZeitraum[0].Split(';');
                            // Erkennung Datumsformat
                            string[] formatStrings2 = {"dd/MM/yyyy", "dd'/'MM'/'yyyy", "M/d/yyyy h:mm tt",
                          "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                          "M/d/yyyy hh:mm tt","M/d/yyyy hh tt",
                          "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                          "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                            System.DateTime dat;
                            // On a successful parse the substrings assume day at positions 0–1,
                            // month at 3–4 and year at 6–9. For example, "01.07.2020" gives Tag
                            // "01", Monat "07", Jahr "2020". The end date in wert2[1] is not
                            // parsed; it is cut at the same positions.
                            if (DateTime.TryParseExact(wert2[0], formatStrings2, new CultureInfo("de-DE"), DateTimeStyles.None, out dat))
                            {
                                ms.WjBeginn = wert2[0];
                                ms.WjBeginnTag = wert2[0].Substring(0, 2);
                                ms.WjBeginnMonat = wert2[0].Substring(3, 2);
                                ms.WjBeginnJahr = wert2[0].Substring(6, 4);
                                ms.Jahr = ms.WjBeginnJahr;
                                ms.WjEnde = wert2[1];
                                ms.WjEndeTag = wert2[1].Substring(0, 2);
                                ms.WjEndeMonat = wert2[1].Substring(3, 2);
                                ms.WjEndeJahr = wert2[1].Substring(6, 4);
                            }
                            else
                            {
                                // Values that match none of the formats are read as compact
                                // yyyyMMdd. For example, "20200701" gives Jahr "2020", Monat "07",
                                // Tag "01" and WjBeginn "01.07.2020". A string shorter than eight
                                // characters makes Substring throw, which reaches the message box
                                // below.
                                ms.WjBeginnTag = wert2[0].Substring(6, 2);
                                ms.WjBeginnMonat = wert2[0].Substring(4, 2);
                                ms.WjBeginnJahr = wert2[0].Substring(0, 4);
                                ms.Jahr = ms.WjBeginnJahr;
                                ms.WjBeginn = ms.WjBeginnTag + "." + ms.WjBeginnMonat + "." + ms.WjBeginnJahr;
                                ms.WjEndeTag = wert2[1].Substring(6, 2);
                                ms.WjEndeMonat = wert2[1].Substring(4, 2);
                                ms.WjEndeJahr = wert2[1].Substring(0, 4);
                                ms.WjEnde = ms.WjEndeTag + "." + ms.WjEndeMonat + "." + ms.WjEndeJahr;
                            }

                        }
                    }
                }
                catch (Exception ex)
                {
                    // Only informs the user. The method goes on with the account-length section,
                    // so a bad period does not on its own stop recognition.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #region SkrParameter
                // Reads only the first impersonalaccount.csv found and skips its header row. An
                // account whose name in column 2 starts with "kasse" and one whose name starts
                // with "edv-software" each supply their number from column 1. Any exception in
                // this block is swallowed, and SkrParameter is then not called.
                try
                {
                    List<string> impersonalaccountList = new List<string>();
                    List<string> all_impersonalaccount = new List<string>();
                    string sUnterkontolaenge = string.Empty;
                    string sImperonalAccountLaenge = string.Empty;
                    string sStandardInvestitionenLaenge = string.Empty;
                    string sStandardInvestitionenUnterkontenLaenge = string.Empty;
                    string sPersonenLaenge = string.Empty;
                    string sPersonenkontoLaenge = string.Empty;
                    string sPersonenkontoUnterkontenLaenge = string.Empty;
                    impersonalaccountList = Directory.EnumerateFiles(PathZeitraum, "impersonalaccount.csv".ToLower(), searchOption: System.IO.SearchOption.AllDirectories).ToList();
                    if (impersonalaccountList.Count > 0)
                    {
                        all_impersonalaccount = File.ReadAllLines(impersonalaccountList[0], encoding).ToList();
                        for (int i = 1; i < all_impersonalaccount.Count; i++)
                        {
                            // The plain Split(';') ignores quoting, so a ';' inside a quoted name
                            // shifts the columns. A line with fewer than three fields throws, and
                            // the swallowed exception skips the rest of this block.
                            if (all_impersonalaccount[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                sImperonalAccountLaenge = all_impersonalaccount[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                                // The round trip through Int64 drops leading zeros, so
                                // "\"0001600\"" becomes "1600". A non-numeric account number
                                // throws here instead.
                                sImperonalAccountLaenge = Convert.ToString(Convert.ToInt64(sImperonalAccountLaenge));
                                break;
                            }
                        }
                        for (int i = 1; i < all_impersonalaccount.Count; i++)
                        {
                            if (all_impersonalaccount[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                sStandardInvestitionenLaenge = all_impersonalaccount[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                                sStandardInvestitionenLaenge = Convert.ToString(Convert.ToInt64(sStandardInvestitionenLaenge));
                                break;
                            }
                         }
                        // ms is passed both as the target and as the first argument. Only the two
                        // values found above can be non-empty; the other five strings are passed
                        // as empty.
                        ms.SkrParameter(ms, sUnterkontolaenge, sPersonenkontoLaenge, sPersonenLaenge, sImperonalAccountLaenge, sStandardInvestitionenLaenge, sPersonenkontoUnterkontenLaenge, sStandardInvestitionenUnterkontenLaenge);
                    }
                    impersonalaccountList.Clear();
                    all_impersonalaccount.Clear();
                }
                catch (Exception) { }
                try
                {
                    // Measures the customer account numbers in column 2 of the first customers.csv
                    // found. Values that parse as a double, under the current culture, are
                    // rewritten without leading zeros: "0430001" becomes "430001", length 6, while
                    // "430001B" stays at length 7.
                    all_Kunden = Directory.EnumerateFiles(PathZeitraum, "customers.csv".ToLower(), searchOption: System.IO.SearchOption.AllDirectories).ToList();
                    if (all_Kunden.Count > 0)
                    {
                        all_Lief = File.ReadAllLines(all_Kunden[0], encoding).ToList();
                        pTempList = new List<int>();
                        for (int i = 1; i < all_Lief.Count; i++)
                        {
                            string Personenkonto = all_Lief[i].Split(';').ElementAt(2).Replace("\"", string.Empty);
                            //der Konverter aus dem Datenkoverter geht leider von einer string mit Zahlen angesprochen aus das da die 0en am Anfang der Kontonummer streichen
                            //SAMPLE "430001B"
                            double number;
                            if (double.TryParse(Personenkonto, out number))
                            {
                                Personenkonto = number.ToString();
                            }
                            // Customer lengths go into pTempList and pTempListSachkonten. Supplier
                            // lengths below go into pTempList and pTempListPersonenkonten, so
                            // pTempList ends up holding both.
                            pTempList.Add(Personenkonto.Length);
                            pTempListSachkonten.Add(Personenkonto.Length);
                        }
                    }
                }
                catch (Exception) { }
                try
                {
                    // Reuses all_Kunden for the suppliers.csv search and all_Lief for its lines.
                    // Column 2 of suppliers.csv is measured the same way as for customers.
                    all_Kunden = Directory.EnumerateFiles(PathZeitraum, "suppliers.csv".ToLower(), searchOption: System.IO.SearchOption.AllDirectories).ToList();
                    if (all_Kunden.Count > 0)
                    {
                        all_Lief = new List<string>();
                        all_Lief = File.ReadAllLines(all_Kunden[0], encoding).ToList();
                        for (int i = 1; i < all_Lief.Count; i++)
                        {
                            string Personenkonto = all_Lief[i].Split(';').ElementAt(2).Replace("\"", string.Empty);
                            //der Konverter aus dem Datenkoverter geht leider von einer string mit Zahlen angesprochen aus das da die 0en am Anfang der Kontonummer streichen
                            //SAMPLE "440001B"
                            double number;
                            if (double.TryParse(Personenkonto, out number))
                            {
                                Personenkonto = number.ToString();
                            }
                            pTempList.Add(Personenkonto.Length);
                            pTempListPersonenkonten.Add(Personenkonto.Length);
                        }
                    }
                }
                catch (Exception) { }
                // Receives the three length lists, which are empty when no customer or supplier
                // file exists or reading it failed. ms.Result afterwards decides whether the
                // method returns early with an emptied client number.
                ms.Personen_Laengen(ms, pTempListSachkonten, pTempListPersonenkonten, pTempList);
                if (!ms.Result)
                {
                    ms.Mandantennummer = string.Empty;
                    mandantenliste.Add(ms);
                    return mandantenliste;
                }

                // A non-empty length coming out of Personen_Laengen is marked as determined,
                // rather than left to whatever default Art_Laenge_Personenkonten has.
                if (!string.IsNullOrEmpty(ms.LaengePersonenkonten))
                {
                    ms.Art_Laenge_Personenkonten = "ermittelt";
                }
                #endregion
                //Hinweis Mandanten vorhanden
                List<String> Tempfile;
                // Unlike the other searches this pattern is not passed through ToLower. When any
                // dtb_mandant2.csv is found, MandantenstammGespeichert receives the full list of
                // matches.
                Tempfile = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                if (Tempfile.Count > 0)
                {
                    ms.MandantenstammGespeichert(ms, Tempfile);
                }
            }
            pTempList.Clear();
            // Reached both after a complete read and after a failed manual check whose ErrorResult
            // was not "OK". Either way ms is added exactly once.
            mandantenliste.Add(ms);
            return mandantenliste;
        }
        /// <summary>
        /// Runs the import in a fixed order: locate files, extend the skip list, read master data,
        /// then read bookings. An option switched off in faktoren leaves that file's path empty,
        /// which skips the step. kontenrahmen_Alt is changed in place through dictSkipkonten.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            string impersonalaccountPath = string.Empty;
            string customers = string.Empty;
            string suppliers = string.Empty;
            string booking = string.Empty;
            string bookingdetails = string.Empty;
            string customersaddresses = string.Empty;
            string assetsPath = string.Empty;
            #region Dateien ermitteln
            // Every CSV below Path_Import is matched against the names in this else-if order. When
            // several files match the same name, the last one enumerated wins. bookingdetails.csv
            // does not contain "booking.csv", so it reaches its own branch.
            foreach (string csvFile in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", searchOption: System.IO.SearchOption.AllDirectories))
            {
                fi = new FileInfo(csvFile);
                string fiName = fi.Name.ToLower();
                if (fiName.Contains("impersonalaccount.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        impersonalaccountPath = fi.FullName;
                    }
                }
                else if (fiName.Contains("addresses.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        customersaddresses = fi.FullName;
                    }
                }
                else if (fiName.Contains("customers.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        customers = fi.FullName;
                    }
                }
                else if (fiName.Contains("suppliers.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        suppliers = fi.FullName;
                    }
                }
                else if (fiName.Contains("booking.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        booking = fi.FullName;
                    }
                }
                else if (fiName.Contains("bookingdetails.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        bookingdetails = fi.FullName;
                    }
                }
                else if (fiName.Contains("assets.csv"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        assetsPath = fi.FullName;
                    }
                }
            }
            #endregion
            #region SKipKonten ermitteln
            // konto_hinzu is 10 to the power of (old impersonal-account length − 4), for lengths 4
            // to 15. For example, length 6 gives 100, so an opening-balance account 1234 becomes
            // the key "123400". Any other length leaves 0, which turns every product below into
            // "0".
            long konto_hinzu = 0;
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
            { konto_hinzu = 1; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
            { konto_hinzu = 10; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
            { konto_hinzu = 100; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
            { konto_hinzu = 1000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
            { konto_hinzu = 10000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
            { konto_hinzu = 100000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
            { konto_hinzu = 1000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
            { konto_hinzu = 10000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
            { konto_hinzu = 100000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
            { konto_hinzu = 1000000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
            { konto_hinzu = 10000000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
            { konto_hinzu = 100000000000; }

            // The ContainsKey check before each Add avoids the ArgumentException that
            // Dictionary.Add throws on a duplicate key, since two of these accounts may scale to
            // the same number. The stored value is always 0; only the key is compared later.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * konto_hinzu), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * konto_hinzu)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * konto_hinzu), 0);
            }
           // Only the old chart values "3" and "4" add extra fixed accounts, scaled the same way.
           // For example, with length 5 and Skr_Alt "3", the keys "14100" and "14110" are added.
           if (faktoren.Skr_Alt == "3")
            {
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1410 * konto_hinzu)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1410 * konto_hinzu), 0);
                }
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1411 * konto_hinzu)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1411 * konto_hinzu), 0);
                }
            }
            if (faktoren.Skr_Alt == "4")
            {
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1210 * konto_hinzu)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1210 * konto_hinzu), 0);
                }
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1211 * konto_hinzu)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1211 * konto_hinzu), 0);
                }
            }
            #endregion
            #region Importieren der Stammdaten
            // Addresses must be read first. DebitorenStamm and KreditorenStamm add an account only
            // when its column-1 key is found in Dict_Adressen, so running them first would leave
            // both master lists empty.
            if (!string.IsNullOrEmpty(customersaddresses))
            {
                AdressStamm(customersaddresses, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(customers))
            {
                DebitorenStamm(customers, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(suppliers))
            {
                KreditorenStamm(suppliers, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(impersonalaccountPath))
            {
                SachkontenStamm(impersonalaccountPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #region Matching Aufbereitung+
            // Bookings are read from bookingdetails.csv alone. BuchungenMatching sets no abort
            // flag itself, and the check only matters when faktoren.Abbruch was set elsewhere.
            if (!string.IsNullOrEmpty(bookingdetails))
            {
                BuchungenMatching(bookingdetails, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (faktoren.Abbruch)
                { return; }
            }
            #endregion
        }
        /// <summary>
        /// Adress Stamm / addresses.csv
        /// </summary>
        #region Stammdaten BSL 4
        private void AdressStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Unlike the other readers this one has no Skip(1), so the first row is stored too,
            // under its own column-0 text. Fields are used as PrepareData returns them. KONTO is
            // not stripped of quotes, so the column-1 keys used in the lookups must have exactly
            // the same form.
            List<string[]> data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i_Line = 0;
            foreach (string[] words in data)
            {
                i_Line++;
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.KONTO = words[0];
                    personenkonto.KURZBEZ = words[1];
                    personenkonto.BEZEICHNUNG = words[2];
                    personenkonto.BEZEICHNUNG2 = words[3];
                    personenkonto.STRASSE = words[4];
                    // Replace changes every "DE" in the value, so "DE" becomes "D". The ISO code
                    // below is taken from the unchanged value and is set only when it has exactly
                    // two characters after quotes are removed, for example "\"AT\"" gives "AT".
                    personenkonto.LAND = words[5].Replace("DE", "D");
                    if (words[5].Replace("\"", "").Length == 2)
                    {
                        personenkonto.LandIsoCode = words[5].Replace("\"", "");
                    }
                    personenkonto.ORT = words[6];
                    // When several rows share an account number, the first one is kept and later
                    // ones are ignored.
                    if (!Dict_Adressen.ContainsKey(personenkonto.KONTO))
                    {
                        Dict_Adressen.Add(personenkonto.KONTO, personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // A row with fewer than seven fields throws IndexOutOfRangeException.
                    // ErrorResult then decides: "OK" skips just that row, and anything else
                    // abandons the rest of the file. i_Line counts from 1 at the first row of
                    // data.
                    if (personenkonto.ErrorResult(ex, i_Line).ToString() == "OK")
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
        }
        /// <summary>
        /// DebitorenStamm / customers.csv
        /// </summary>
        private void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i_Line = 0;
            // Skip(1) drops the header row, so i_Line is 1 at the first customer.
            foreach (string[] words in data.Skip(1))
            {
                i_Line++;
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 1 is the key into Dict_Adressen. It must match column 0 of
                    // addresses.csv exactly, including any quotes or leading zeros.
                    string NewDebNr = words[1];
                    //Eine Nummer die Verknüpfung mit den Buchungen herstellt 6001
                    personenkonto.AltKonto = words[2].Replace("\"", "");
                    // Normalizes a numeric old account number by dropping its leading zeros, for
                    // example "0006001" becomes "6001". Values such as "D6001" are left unchanged.
                    double number;
                    if (double.TryParse(personenkonto.AltKonto, out number))
                    {
                        personenkonto.AltKonto = number.ToString();
                    }
                    // With Praefix_Personen_Ersetzen set, every "D" in the converted number is
                    // replaced. For example, "D6001" with debitor prefix "1" becomes "16001".
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (faktoren.Praefix_Personen_Ersetzen)
                    {
                        personenkonto.KONTO = personenkonto.KONTO.Replace("D", faktoren.Praefix_Debitor);
                    }
                    double tmpResult;
                    // A number that is still non-numeric is rejected. Only without an active chart
                    // change does it go into the static hint list; with KrWechselAktiv it is
                    // dropped silently.
                    if (!double.TryParse(personenkonto.KONTO, out tmpResult))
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
                    //Nummern erweitern samt überprüfung der Kontenrahmenlänge
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        // The multiplication appends zeros, for example "16001" × 10 gives
                        // "160010". Only factors above 1 are applied.
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    // A number outside the new debitor range opens the Error_Multiplizieren
                    // dialog. OK records it as a hint and goes on. Any other answer leaves the
                    // method at once, skipping the sort below.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (personenkonto.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    // Customers whose key has no address record are not added to
                    // ListeStammDebitoren at all, so every customer master record needs a matching
                    // row in addresses.csv.
                    if (!string.IsNullOrEmpty(NewDebNr) && Dict_Adressen.ContainsKey(NewDebNr))
                    {
                        personenkonto.KURZBEZ = Dict_Adressen[NewDebNr].KURZBEZ;
                        personenkonto.BEZEICHNUNG = Dict_Adressen[NewDebNr].BEZEICHNUNG;
                        personenkonto.BEZEICHNUNG2 = Dict_Adressen[NewDebNr].BEZEICHNUNG2;
                        personenkonto.STRASSE = Dict_Adressen[NewDebNr].STRASSE;
                        personenkonto.LAND = Dict_Adressen[NewDebNr].LAND;
                        personenkonto.LandIsoCode = Dict_Adressen[NewDebNr].LandIsoCode;
                        personenkonto.ORT = Dict_Adressen[NewDebNr].ORT;
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // Failures such as a short row or an overflowing Int64 go through ErrorResult.
                    // "OK" skips the row, anything else ends the method without sorting.
                    if (personenkonto.ErrorResult(ex, i_Line).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            // Every KONTO added in this call passed the numeric range check above, so the Int64
            // sort key can be computed for it. Sorting replaces the list object on
            // thirdPartyProvidersImport.
            data.Clear();
            //Listen Sortieren Debitoren --------------------------------------------------------
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// KreditorenStamm / suppliers.csv
        /// </summary>
        private void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i_Line = 0;
            // Mirrors DebitorenStamm for suppliers. The differences are the "K" prefix
            // replacement, the creditor number range and the target list ListeStammKreditoren.
            foreach (string[] words in data.Skip(1))
            {
                i_Line++;
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    string NewDebNr = words[1];
                    //Eine Nummer die Verknüpfung mit den Buchungen herstellt 6001
                    personenkonto.AltKonto = words[2].Replace("\"", "");
                    double number;
                    if (double.TryParse(personenkonto.AltKonto, out number))
                    {
                        personenkonto.AltKonto = number.ToString();
                    }
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (faktoren.Praefix_Personen_Ersetzen)
                    {
                        // Every "K" in the converted number is replaced by
                        // faktoren.Praefix_Kreditor. For example, "K70001" with prefix "7" becomes
                        // "770001".
                        personenkonto.KONTO = personenkonto.KONTO.Replace("K", faktoren.Praefix_Kreditor);
                    }
                    double tmpResult;
                    if (!double.TryParse(personenkonto.KONTO, out tmpResult))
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
                    //Nummern erweitern samt überprüfung der Kontenrahmenlänge
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    // The range check uses the creditor bounds Neu_Skr_Von_Kreditoren and
                    // Neu_Skr_Bis_Kreditoren, and the dialog is told "Kreditoren".
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (personenkonto.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    // As with customers, a supplier is only added when its column-1 key has an
                    // address record.
                    if (!string.IsNullOrEmpty(NewDebNr) && Dict_Adressen.ContainsKey(NewDebNr))
                    {
                        personenkonto.KURZBEZ = Dict_Adressen[NewDebNr].KURZBEZ;
                        personenkonto.BEZEICHNUNG = Dict_Adressen[NewDebNr].BEZEICHNUNG;
                        personenkonto.BEZEICHNUNG2 = Dict_Adressen[NewDebNr].BEZEICHNUNG2;
                        personenkonto.STRASSE = Dict_Adressen[NewDebNr].STRASSE;
                        personenkonto.LAND = Dict_Adressen[NewDebNr].LAND;
                        personenkonto.LandIsoCode = Dict_Adressen[NewDebNr].LandIsoCode;
                        personenkonto.ORT = Dict_Adressen[NewDebNr].ORT;
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, i_Line).ToString() == "OK")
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
            //Listen Sortieren Kreditoren --------------------------------------------------------
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// SachkontenStamm / impersonalaccount.csv
        /// </summary>
        private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Column 1 holds the account number and column 2 its name, with trailing spaces
            // trimmed. Each row yields one impersonal account and, when the converted number has a
            // sub-account part, one sub-account.
            List<string[]> data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i_Line = 0;
            foreach (string[] words in data.Skip(1))
            {
                i_Line++;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.AltKonto = words[1].Replace("\"", "");
                    double number;
                    if (double.TryParse(sachkonto.AltKonto, out number))
                    {
                        sachkonto.AltKonto = number.ToString();
                    }
                    sachkonto.BEZEICHNUNG = words[2].Replace("\"", "").TrimEnd();
                    sachkonto.KURZBEZ = words[2].Replace("\"", "").TrimEnd();
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    // A '.' in the converted number marks a sub-account. For example, "1234.5"
                    // makes KONTO "1234" and passes "5" with the row's name to
                    // UnterkontoSachkontoErmitteln. The main account's names are then blanked.
                    string[] buh = sachkonto.KONTO.Split('.');
                    if (buh.Length > 1)
                    {
                        sachkonto.KONTO = buh[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, buh[1], sachkonto.BEZEICHNUNG, buh[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }
                    double tmpResult;
                    // Only numeric numbers are extended through Sachkonto_Nummern_Erweitern.
                    // Non-numeric ones are skipped, and they are listed as hints only when no
                    // chart change is active.
                    if (double.TryParse(sachkonto.KONTO, out tmpResult))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                        }
                        continue;
                    }
                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    // The sub-account is added only when its SATZARTUKTO reads "UK" after
                    // UnterkontoSachkontoErmitteln. A row without '.' still yields its impersonal
                    // account.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (sachkonto.ErrorResult(ex, i_Line).ToString() == "OK")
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
            //Listen Sortieren Sachkonten --------------------------------------------------------
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are sorted first by main account and then by sub-account number. Both
            // keys are converted with Int64 and must therefore be numeric.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }
        #endregion
        /// <summary>
        /// Reads bookingdetails.csv by fixed column positions: 2 for the period, 4–7 for amounts, 9
        /// for the voucher date, 10 for the text, 11 for the voucher number, 12/14/16 for the
        /// account, 13/15/16/17 for the contra account and 18 for the sort key. Surviving rows are
        /// collected and handed over in a single call once the whole file has been read.
        /// </summary>
        private void BuchungenMatching(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> lBuchungen = new List<Buchung>();
            // Amounts are parsed with de-DE, so "1.234,56" is read as 1234.56. The dates further
            // down use the current culture instead.
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i_Line = 0;
            foreach (string[] words in data)
            {
                i_Line++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.AltKonto = words[12].Replace("\"", "");
                    #region Kopf + Kopfzeile in csv vorhanden
                    // A header row is recognized by the text in column 12 rather than by its
                    // position, so a header repeated inside the file is skipped as well.
                    if (buchung.AltKonto.ToLower().Equals(@"impersonalaccountnumber"))
                    {
                        continue;
                    }
                    #endregion
                    // When column 12 is empty the account comes from column 14, and when that is
                    // empty too, from column 16.
                    if (string.IsNullOrEmpty(buchung.AltKonto))
                    {
                        buchung.AltKonto = words[14].Replace("\"", "");
                        if (string.IsNullOrEmpty(buchung.AltKonto))
                        {
                            buchung.AltKonto = words[16].Replace("\"", "");
                        }
                    }
                    double number;
                    if (double.TryParse(buchung.AltKonto, out number))
                    {
                        buchung.AltKonto = number.ToString();
                    }
                    // The prefix replacement runs here whatever Praefix_Personen_Ersetzen says,
                    // and only when the number starts with "K" or "D". For example, "D6001" with
                    // debitor prefix "1" becomes "16001".
                    if (buchung.AltKonto.StartsWith("K"))
                    {
                        buchung.AltKonto = buchung.AltKonto.Replace("K", faktoren.Praefix_Kreditor);
                    }
                    else if (buchung.AltKonto.StartsWith("D"))
                    {
                        buchung.AltKonto = buchung.AltKonto.Replace("D", faktoren.Praefix_Debitor);

                    }
                    buchung.BELEGNR = words[11].Replace("\"", "");
                    // Ermitteln_Konto sets buchung.Abgelehnt when the account cannot be mapped.
                    // Such rows go into the static hint list and are not checked any further.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    bool bSkipKontoCheck = false;
                    double tmpResult;
                    // Numeric old account numbers go through Int64 so they have the same form as
                    // the integer-string keys built in DatenEinlesen. A row whose account is on
                    // the skip list is dropped without a hint.
                    if (Double.TryParse(buchung.AltKonto, out tmpResult))
                    {
                        bSkipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        bSkipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (bSkipKontoCheck)
                    {
                        continue;
                    }
                    buchung.AltGegenkonto = words[13].Replace("\"", "");

                    // The contra account falls back from column 13 to 15, 16 and 17, and finally
                    // to the new chart's clearing account. Column 16 therefore appears in both the
                    // account chain and the contra chain.
                    if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                    {
                        buchung.AltGegenkonto = words[15].Replace("\"", "");
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            buchung.AltGegenkonto = words[16].Replace("\"", "");
                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                buchung.AltGegenkonto = words[17].Replace("\"", "");
                                if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                                {
                                    buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                }
                            }
                        }
                    }
                    if (buchung.AltGegenkonto.StartsWith("K"))
                    {
                        buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("K", faktoren.Praefix_Kreditor);
                    }
                    else if (buchung.AltGegenkonto.StartsWith("D"))
                    {
                        buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("D", faktoren.Praefix_Debitor);
                    }
                    double number2;
                    if (double.TryParse(buchung.AltGegenkonto, out number2))
                    {
                        buchung.AltGegenkonto = number2.ToString();
                    }
                    // Unlike the account, a rejected contra account drops the row without an entry
                    // in any hint list.
                    buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        continue;
                    }
                    // Everything after the fourth character of column 2 is read as the
                    // business-year month, for example "202003" gives 3. BuchungsMonat turns that
                    // month into the posting date.
                    buchung.WjMonat = Convert.ToInt32(words[2].Replace("\"", string.Empty).Substring(4));
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    // ToShortDateString and DateTime.Parse both use the current culture, so the
                    // posting date round-trips and yields the calendar month and year.
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGDATUM = words[9].Replace("\"", "");
                    // Convert.ToDateTime throws on an unreadable voucher date. The row then goes
                    // through ErrorResult like any other failure.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSTEXT = words[10].Replace("\"", "");
                    #region Betrag
                    double DebetBetrag = 0;
                    double CreditBetrag = 0;
                    double DaurBetrag = 0;
                    string soll = words[4].Replace("\"", "");
                    if (soll.Contains(@"-"))
                    {
                        Convert.ToDouble(soll.Replace(@"-", string.Empty), cultureInfo);
                    }
                    else
                    {
                        Convert.ToDouble(soll, cultureInfo);
                    }
                    // A '-' anywhere in the text negates the value, so both "-12,50" and "12,50-"
                    // give -12.5.
                    string haben = words[5].Replace("\"", "");
                    if (haben.Contains(@"-"))
                    {
                        DebetBetrag = Convert.ToDouble(haben.Replace(@"-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        DebetBetrag = Convert.ToDouble(haben, cultureInfo);
                    }
                    string creditBuch = words[6].Replace("\"", "");
                    if (creditBuch.Contains(@"-"))
                    {
                        CreditBetrag = Convert.ToDouble(creditBuch.Replace(@"-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        CreditBetrag = Convert.ToDouble(creditBuch, cultureInfo);
                    }
                    string durcher = words[7].Replace("\"", "");
                    if (durcher.Contains(@"-"))
                    {
                        DaurBetrag = Convert.ToDouble(durcher.Replace(@"-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        DaurBetrag = Convert.ToDouble(durcher, cultureInfo);
                    }
                    // The amount is column 5 plus column 6 minus column 7, rounded to two
                    // decimals. For example, 100,00 + 0,00 − 20,00 gives 80, and 0 + 0 − 50 gives
                    // -50.
                    buchung.BETRAG = Math.Round(DebetBetrag + CreditBetrag - DaurBetrag, 2);
                    // Zero amounts are dropped. A negative amount is kept as a negative value in
                    // BetragHaben, and a positive one goes to BetragSoll.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    else if (buchung.BETRAG < 0)
                    {
                        buchung.BetragHaben = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.BetragSoll = buchung.BETRAG;
                    }
                    #endregion
                    // Buchungsschlüssel und Saldovortrag setzen
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // If either side equals any of the three opening-balance accounts of the
                        // new chart, the row gets key "7" and BetragSaldovortrag; all other rows
                        // get "4". Convert.ToInt64 requires numeric KONTO and GEGENKONTO, and a
                        // failure goes to ErrorResult.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG; ;
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }
                    //erstmal mit aufnehmen und später mit den Stammdaten (AltDebitor-, AltKreditorSachen ) abgleichen
                    buchung.SortNumber = words[18].Replace("\"", "");
                    lBuchungen.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, i_Line).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        // Leaving here skips Buchungen_Einzeln_BSL4, so after an abort no booking
                        // from this file reaches the import, including rows already collected.
                        return;
                    }
                }
            }
            data.Clear();
            // The hand-over happens once, after the whole file has been read, with every row that
            // survived the filters above.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(lBuchungen, faktoren);
        }
        /// <summary>
        /// Reads a tab-separated fixed-asset file into three lists on thirdPartyProvidersImport:
        /// asset master, asset development and opening movement. The loop runs from index 1 to
        /// Count − 2, so the first and last lines are not read; with 10 lines, indices 1 to 8 are
        /// processed.
        /// </summary>
        private void AnlagenbuchhaltungStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Inventarnummer, Anlagenbezeichnung, SachKonto, Afa-Methode, AfaJahre, AnsKostenLaufendesWj, WPKum, AfaLaufendesWj
            StringReader strReader;
            List<string> Liststr = new List<string>();
            Liststr = File.ReadAllLines(path, encoding).ToList();
            for (int i = 1; i < Liststr.Count - 1; i++)
            {
                string[] csvSplit;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();
                // A line that fails to parse with quote handling is parsed again without it. If
                // the second attempt throws as well, there is no catch around it and the exception
                // leaves the method.
                try
                {
                    strReader = new StringReader(Liststr[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { "\t", };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        csvSplit = parser.ReadFields();
                    }
                }
                catch (Exception)
                {
                    strReader = new StringReader(Liststr[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { "\t", };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvSplit = parser.ReadFields();
                    }
                }
                try
                {
                    wirtschaftsgut.Buchungskreis = 0;
                    // Column 0 may carry a suffix after '-'. For example, "0440-02" gives the
                    // impersonal account 440 and the asset id "44002"; without a '-' the id is
                    // just "440".
                    string[] sKontoKlasse = csvSplit[0].Replace("\"", "").Split('-');
                    long lSachkonto = Convert.ToInt64(sKontoKlasse[0].Replace("\"", ""));
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(lSachkonto), faktoren.KrWechselAktiv));
                    string[] hhh = wirtschaftsgut.FibuKonto.ToString().Split('.');
                    if (hhh.Length > 1)
                    {
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(hhh[0]);
                    }
                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                    if (sKontoKlasse.Length == 2)
                    {
                        wirtschaftsgut.WgId = lSachkonto + sKontoKlasse[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        wirtschaftsgut.WgId = lSachkonto + "";
                    }
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;
                    wirtschaftsgut.InventarBezeichnung = csvSplit[1].Replace("\"", "").Replace(";", " ");

                    //Afa Zuordnung ermitteln
                    wirtschaftsgut.Afa_Art = csvSplit[3].Replace("\"", "");
                    // The depreciation codes are compared case-sensitively. An empty code is set
                    // to "80" with "keine Afa". Any code not listed here keeps its raw text and
                    // gets no Afa_ArtText.
                    if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("deg"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("d/l"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("geb"))                    {
                        wirtschaftsgut.Afa_Art = "12";  
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("gwg"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("hsv"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("k"))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "Keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("kts"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("lin"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sas"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sb"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("spo"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }
                    wirtschaftsgut.AKHKDatum = csvSplit[2].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = wirtschaftsgut.AKHKDatum;
                    // The useful life in column 4 is given in years and stored in months, for
                    // example "5" gives 60. These Convert calls use the current culture for the
                    // decimal separator.
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(csvSplit[4].Replace("\"", "")) * 12;
                    wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(csvSplit[5].Replace("\"", ""));
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(csvSplit[6].Replace("\"", ""));
                    wirtschaftsgut.NAfaVj = Convert.ToDouble(csvSplit[7].Replace("\"", ""));
                    double Wertberechtigung = Convert.ToDouble(csvSplit[8].Replace("\"", ""));
                    string PlKto = csvSplit[0].Replace("\"", "");
                    // When the acquisition cost at the start of the year is 0, the depreciation
                    // carried over from earlier years is reset to 0 as well.
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                        {
                            wirtschaftsgut.NAfaVj = 0;
                        }
                        wirtschaftsgut.Restwert = 1;
                        wirtschaftsgut.UebDegLin = "1";
                        wirtschaftsgut.WirkGlAfaBetrag = "1";
                        wirtschaftsgut.Rundung = "1";
                        wirtschaftsgut.UstObjekt = "1";
                        inventarentwicklung.Buchungskreis = 0;
                        inventarentwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                        inventarentwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                        inventarentwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                        inventarentwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                        inventarentwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                        inventarentwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                        inventarentwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                        // Akhk_Zugang, Akhk_Abgang and Akhk_Zuschreibung are read here, but this
                        // method never assigns them. They carry whatever values the new
                        // Inventarentwicklung already holds.
                        inventarentwicklung.Buchwert_Zugang = inventarentwicklung.Akhk_Zugang;
                        inventarentwicklung.Buchwert_Abgang = inventarentwicklung.Akhk_Abgang;
                        inventarentwicklung.Buchwert_Zuschreibung = inventarentwicklung.Akhk_Zuschreibung;
                        inventarentwicklung.Afa_Zugang = Wertberechtigung;
                        inventarentwicklung.Buchwert_Afa = Wertberechtigung;
                        inventarentwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                        inventarentwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                        inventarentwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                        inventarentwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                        inventarentwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                        if (inventarentwicklung.Akhk_Zugang > 0)
                        {
                            inventarentwicklung.Afa_Zugang = Wertberechtigung;
                        }
                        inventarentwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                        inventarentwicklung.UstObjekt = "1";
                        if (inventarentwicklung.Akhk_Abgang != 0)
                        {
                            // A non-zero disposal sets the disposal book value to the opening book
                            // value minus column 8. The depreciation disposal is the carried-over
                            // plus the added depreciation, rounded to two decimals.
                            inventarentwicklung.Buchwert_Abgang = inventarentwicklung.Buchwert_BeginnWj - Wertberechtigung;
                            inventarentwicklung.Afa_Abgang = Math.Round(inventarentwicklung.Afa_BeginnWj+inventarentwicklung.Afa_Zugang, 2);
                        }
                        thirdPartyProvidersImport.ListeInventarstamm.Add(wirtschaftsgut);
                        thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung);
                        inventarBewegung.Buchungskreis = 0;
                        inventarBewegung.WgId = wirtschaftsgut.WgId;
                        inventarBewegung.BewegKey = "1";
                        inventarBewegung.BewegDatum = faktoren.Wj_Beginn;
                        inventarBewegung.BewegArtNr = "100";
                        inventarBewegung.BewegArtText = "\"Vortrag\"";
                        inventarBewegung.IntNrBeweg = "1";
                        inventarBewegung.KzIntExt = "i";
                        inventarBewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();
                        inventarBewegung.AhkBetrag = wirtschaftsgut.AKHKBeginnWj.ToString();
                        inventarBewegung.NAfa = wirtschaftsgut.NAfaVj;
                    // AhkBetrag was written with double.ToString and is parsed back under the same
                    // culture. Only assets with a non-zero opening acquisition cost get an opening
                    // movement.
                    if(Convert.ToDouble(inventarBewegung.AhkBetrag)!= 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                    }
                }
                catch (Exception ex)
                {
                    // The message shows i, the zero-based index into the file's lines. With
                    // OKCancel, OK skips the asset and Cancel ends the whole asset import.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }
    }
}
