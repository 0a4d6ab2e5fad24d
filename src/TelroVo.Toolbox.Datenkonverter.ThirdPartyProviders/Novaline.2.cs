/*
 * Reads a tab-separated CSV export that comes with an index.xml manifest, detects one client's
 * master data from it, and turns its ledger accounts, customers, suppliers and postings into the
 * toolbox's import lists. CanConvert recognises the export from its file names.
 * MandantenstammAusWirtschaftsjahr builds a single Mandantenstamm from four sources: the supplier
 * block and table validity periods in index.xml, named special accounts in sachkonten.csv, the
 * digit lengths of customer and supplier numbers, and an optional dtb_mandant2.csv. DatenEinlesen
 * first clears kontenrahmen_Alt.dictSkipkonten. It then runs the ledger, customer, supplier and
 * posting readers in that order, so the collective accounts that the customer and supplier readers
 * add to dictSkipkonten are already there when the posting reader calls SkipKonto_Check. Every
 * posting that names a tax account gets an extra booking from BuchungSteuerkonten, appended
 * directly after it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Datenkonverter.DatenPruefung;
using System.Xml;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public class Novaline : IThirdPartyProvider
    {
        /// <summary>
        /// Windows code page 1252 is used for every file read in this class. The match on
        /// "saldenvorträge, sachkonten" in the account scan depends on it, because the umlaut has
        /// to decode correctly for StartsWith to succeed.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// Constant label returned to the caller; nothing in this class reads it.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "BSL 4";
            }
        }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// The properties from here down to Praefix_Txt_Kreditoren_Value are fixed answers to the
        /// provider interface. No setter or state changes them, so every instance reports the same
        /// options.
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
        /// Postings, customers, ledger accounts and suppliers are all both enabled and checked.
        /// These are the four data kinds DatenEinlesen can read, and each is still gated by the
        /// matching faktoren.Chk_ flag.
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
        /// Client master data is reported as checked while not enabled.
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
        /// Open-item lists, balance lists, fixed assets, documents, free fields and standard skip
        /// accounts are all reported as off. No code in this class produces data for them.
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
                return false;
            }
        }
        public bool chk_SaldenListen_Checked
        {
            get
            {
                return false;
            }
        }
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
        /// All prefix options are off and both prefix values are 0, so no customer or supplier
        /// prefix is offered for this export.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                return false;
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
                return false;
            }
        }
        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 0;
            }
        }
        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 0;
            }
        }
        /// <summary>
        /// Without an override of ToString this yields the fully qualified type name. Later code
        /// keeps only the part after the last '.', which becomes mandant.Provider and the name
        /// passed to Error_AnzahlJahre_Result.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }
        /// <summary>
        /// Returns true only when, across all given paths, some file name contains each of
        /// buchungen.csv, sachkonten.csv, staaten.csv and index.xml. Names are lower-cased and
        /// matched with Contains, so a longer name that embeds one of these still counts.
        /// debitoren.csv, kreditoren.csv and adressen.csv are not required. An empty sequence
        /// returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Sachkonten = "sachkonten.csv";
            string Buchungen = "buchungen.csv";
            string Staaten = "staaten.csv";
            string index = "index.xml";
            bool enabledSachkonten = false;
            bool enabledBuchungen = false;
            bool enabledStaaten = false;
            bool enabledindex = false;

            foreach (string str in FremdanbieterInfos)
            {
                // Only the file name part is tested, so the folder names in the path never cause a
                // match.
                FileInfo info = new FileInfo(str);
                if (info.Name.ToLower().Contains(Buchungen))
                {
                    enabledBuchungen = true;
                }
                if (info.Name.ToLower().Contains(Sachkonten))
                {
                    enabledSachkonten = true;
                }
                if (info.Name.ToLower().Contains(index))
                {
                    enabledindex = true;
                }
                if (info.Name.ToLower().Contains(Staaten))
                {
                    enabledStaaten = true;
                }
            }
            return ((enabledBuchungen && enabledSachkonten) && enabledStaaten && enabledindex);
        }
        /// <summary>
        /// One-element list holding the only provider name this class answers to.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> provider = new List<string> { "Novaline" };
            return provider;
        }

        /// <summary>
        /// Case-sensitive exact comparison against the names from EmbeddedProvider. Any other name,
        /// including one differing only in case, returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var gefunden = false;
            EmbeddedProvider();
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    gefunden = true;
                    break;
                }
            }
            return gefunden;
        }

        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm. When detection fails, that entry
        /// has an empty Mandantennummer, and callers can tell failure apart by that and by Result.
        /// The work runs in a fixed order: provider check, the year-count guard on sachkonten.csv,
        /// the fiscal year from index.xml, then special accounts and number lengths, the
        /// length-kind tags, and finally the stored client file. Faktoren is not read here.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> list = new List<Mandantenstamm>();
            List<string> headerInfo = new List<string>();
            Mandantenstamm mandant = new Mandantenstamm();

            // Only the literal "manuell" triggers the Analyse check, which sets mandant.Result.
            // Any other value, including null, treats the provider as confirmed.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            else
                mandant.Result = true;

            #region CheckAnbieter
            // After a failed manual check, an "OK" from ErrorResult returns at once. Any other
            // answer skips the whole detection block and falls through to the length tags and the
            // dtb_mandant2.csv read, so the mandant is still returned, only without fiscal-year
            // data.
            if (!mandant.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    
                    list.Add(mandant);
                    return list;
                }
            }
            else
            {
                var pathsKonten = new List<string>();
                // Searches every subfolder. The count, not the content, is what matters here.
                pathsKonten = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories)
                   .Select(file => file).ToList();

                // More than one sachkonten.csv below the chosen folder means several years were
                // selected. Error_AnzahlJahre_Result is told the count and the short provider
                // name, and the mandant is returned with Result false and an empty number,
                // whatever that call returns.
                if (pathsKonten.Count > 1)
                {
                    var dr = mandant.Error_AnzahlJahre_Result(pathsKonten.Count, NameDerKlasse.Split(new[] { '.' }).Last());
                    pathsKonten.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                   
                    list.Add(mandant);
                    return list;
                }
                #endregion

                #region Wirtschaftsjahr holen
                // Any exception in the fiscal-year block is shown to the user in a message box,
                // and detection then continues with the account scan. The mandant keeps whatever
                // fields were set before the failure.
                try
                {
                    // Each index.xml found overwrites the same mandant fields, so with several
                    // manifests the last one enumerated decides the result.
                    foreach (var path in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        var info = new FileInfo(path);
                        var pathOfCompany = info.Directory.Name;
                        
                        List<string> resultvalues = new List<string>();

                        var document = new XmlDocument();
                        document.Load(info.FullName);
                        XmlElement root = document.DocumentElement;
                        var outerXml = root.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < outerXml.Count; i++)
                        {
                            // The InnerXml of each DataSupplier is taken with every '/' removed,
                            // which turns closing tags into copies of the opening tags. Any '/'
                            // inside the values is removed as well.
                            resultvalues.Add(outerXml[i].InnerXml.Replace("/", ""));
                        }
                        // now seperate name and location

                        for (int i = 0; i < resultvalues.Count; i++)
                        {
                            // Worked example:
                            // "<Name>A<Name><Location>B<Location><Comment>C<Comment>" splits into
                            // "", "A", "", "B", "", "C", "". That puts the name at index 1 and the
                            // location at index 3. This only holds when the three child elements
                            // appear in exactly this order, and with several DataSupplier elements
                            // the last one wins.
                            string[] headerInfotemp = resultvalues[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                            // InnerXml keeps the XML escape for '&', so a name such as "A &amp; B"
                            // is stored as "A und B".
                            String Name = headerInfotemp[1].Replace("&amp;", "und");
                            String Location = headerInfotemp[3];
                            String Comment = headerInfotemp[5];
                            mandant.Name1 = Name;
                            mandant.Kurzbezeichnung = Name;
                            mandant.Ort = Location;
                        }
                        List<string> resultvalueurl = new List<string>();
                        // URL texts are collected and sorted with the default string comparer. Any
                        // failure is swallowed and leaves the list partly filled or empty, which
                        // later leaves the period list empty.
                        try
                        {
                            root = document.DocumentElement;
                            outerXml= root.GetElementsByTagName("URL");
                            for (int i = 0; i < outerXml.Count; i++)
                            {
                               resultvalueurl.Add(outerXml[i].InnerXml);
                            }
                            resultvalueurl = resultvalueurl.OrderBy(q => q).ToList();
                        }
                        catch (Exception) { }

                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> accountList = new List<Zeitraum>();
                        var XDocument = new XmlDocument();
                        XDocument.Load(info.FullName);
                        // Uses root from the first XmlDocument and selects every Table element
                        // below any Media element.
                        System.Xml.XmlNodeList Childnodes = root.SelectNodes("//Media//Table");
                        try
                        {
                            // For each sorted URL, every Table whose URL child text equals it
                            // contributes at most one Zeitraum: the first Validity child that has
                            // both a From and a To. A Table without a Validity child is passed
                            // over. A Table without a URL child makes SelectSingleNode return null,
                            // and the resulting exception ends the whole loop through the empty
                            // catch, keeping only the periods found so far.
                            for (int i1 = 0; i1 <= resultvalueurl.Count - 1; i1++)
                            {
                                
                                foreach (XmlNode nodes in Childnodes)
                                {
                                    if ((nodes.SelectSingleNode("URL").InnerText ?? "") == (resultvalueurl[i1] ?? "") && nodes.SelectSingleNode("Validity") != null)
                                    {
                                        
                                        foreach (XmlNode node in nodes.SelectSingleNode("Validity").ChildNodes)
                                        {
                                            zeitraum = new Zeitraum
                                            {
                                                Datei = resultvalueurl[i1]
                                            };
                                            try
                                            {
                                                zeitraum.Anfang = node.SelectSingleNode("From").InnerText;
                                                zeitraum.Ende = node.SelectSingleNode("To").InnerText;
                                            }
                                            catch (Exception e)
                                            {
                                                // A Validity child missing From or To is skipped,
                                                // and the next child is tried for the same table.
                                                continue;
                                            }
                                            accountList.Add(zeitraum);
                                            break;
                                        }
                                    }
                                }
                            }
                           
                        }
                        catch (Exception) { }

                        var zeitraumDateien = new List<string>();
                        // The fiscal year comes from the first collected period whose URL contains
                        // an upper-case "K". The test is case-sensitive. If no period qualifies,
                        // zeitraumDateien stays empty, the index at [0] throws, and the outer
                        // catch shows the message with no fiscal-year fields set.
                        foreach (var item in accountList)
                        {
                            if (item.Datei.Contains("K"))
                            {
                                zeitraumDateien.Add(item.Anfang + ";" + item.Ende);
                                break;
                            }
                        }
                        var zeitraumtempFirstline = zeitraumDateien[0].Split(new[] { ';' });

                        //Wirtschaftsjahrwerte
                        mandant.WjBeginn = zeitraumtempFirstline[0];
                        mandant.WjEnde = zeitraumtempFirstline[1];
                        var dateBeginnFirstline = mandant.WjBeginn.Split(new[] { '.' });
                        mandant.WjBeginnTag = dateBeginnFirstline[0];
                        mandant.WjBeginnMonat = dateBeginnFirstline[1];
                        mandant.WjBeginnJahr = dateBeginnFirstline[2];
                        mandant.Jahr = mandant.WjBeginnJahr;
                        var dateEndeFirstline = mandant.WjEnde.Split(new[] { '.' });
                        mandant.WjEndeTag = dateEndeFirstline[0];
                        mandant.WjEndeMonat = dateEndeFirstline[1];
                        mandant.WjEndeJahr = dateEndeFirstline[2];

                        // The folder that holds the index.xml is kept as the location of the
                        // original accounting data.
                        mandant.PathOriginalFibu = info.DirectoryName;

                        // Result is set to true only after a complete manifest has been processed
                        // without an exception.
                        mandant.Provider = NameDerKlasse.Split(new[] { '.' }).Last();
                        mandant.Result = true;
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion

                #region Sachkonten //Debitoren// Kreditoren für SKR03/04 , Längen der Konten ermitteln
                // Any exception in this block is swallowed silently. That includes a non-numeric
                // account number, a row with too few columns, or a file read error. The special
                // accounts and lengths then stay as they were, and detection continues with the
                // tags below.
                try
                {
                    var pathsSachkonten = new List<string>();
                    var lines = new List<string>();
                    var pathsDebitoren = new List<string>();
                    var pathsKreditoren = new List<string>();
                    var linesDeb = new List<string>();
                    var linesKred = new List<string>();
                    List<int> LaengePersonenkonten = new List<int>();
                    List<int> LaengeDebitoren = new List<int>();
                    List<int> LaengeKreditoren = new List<int>();

                    pathsSachkonten = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories)
                        .Select(file => file).ToList();

                    if (pathsSachkonten.Count > 0)
                    {
                        // In this scan, column 3 of sachkonten.csv holds the account name that is
                        // searched and column 0 holds the number that is taken.
                        var Spalte_AltKonto = 3;
                        var Spalte_GruppenKonto = 0;

                        var KontoBanken = string.Empty;
                        var KontoForderungen = string.Empty;
                        var KontoGeldTransit = string.Empty;
                        var KontoKasse = string.Empty;
                        var KontoEDV = string.Empty;
                        var KontoSaldenVortraege = string.Empty;
                        var KontoVerbindlichkeiten = string.Empty;
                        // Only the first sachkonten.csv found is read. The guard above ensures
                        // there is at most one.
                        lines = File.ReadAllLines(pathsSachkonten[0], encoding).ToList();

                        // Each of the seven loops below starts at row 1 to skip the header and
                        // stops at the first row whose lower-cased name starts with its prefix. If
                        // no row matches, the account stays empty. The Int64 round trip drops
                        // leading zeros, so "00001200" becomes "1200".
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("bank"))
                            {
                                KontoBanken = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoBanken = Convert.ToString(Convert.ToInt64(KontoBanken));
                                break;
                            }
                        }
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("forderungen aus"))
                            {
                                KontoForderungen = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoForderungen = Convert.ToString(Convert.ToInt64(KontoForderungen));
                                break;
                            }
                        }
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("geldtransit"))
                            {
                                KontoGeldTransit = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoGeldTransit = Convert.ToString(Convert.ToInt64(KontoGeldTransit));
                                break;
                            }
                        }
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("kasse"))
                            {
                                KontoKasse = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoKasse = Convert.ToString(Convert.ToInt64(KontoKasse));
                                break;
                            }
                        }
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("edv"))
                            {
                                KontoEDV = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoEDV = Convert.ToString(Convert.ToInt64(KontoEDV));
                                break;
                            }
                        }
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                KontoSaldenVortraege = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoSaldenVortraege = Convert.ToString(Convert.ToInt64(KontoSaldenVortraege));
                                break;
                            }
                        }
                        for (int i = 1; i < lines.Count; i++)
                        {
                            var value = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_AltKonto).Replace("\"", string.Empty);
                            if (value.ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                KontoVerbindlichkeiten = lines[i].Split(new[] { '\t' }).ElementAt(Spalte_GruppenKonto).Replace("\"", string.Empty);
                                KontoVerbindlichkeiten = Convert.ToString(Convert.ToInt64(KontoVerbindlichkeiten));
                                break;
                            }
                        }
                        // All seven numbers are handed over together, with an empty string for any
                        // name that did not match.
                        mandant.SkrParameter(mandant, KontoBanken, KontoForderungen, KontoGeldTransit, KontoKasse, KontoEDV, KontoSaldenVortraege, KontoVerbindlichkeiten);

                    }
                    // debitoren.csv is optional. Without it no customer lengths are collected, and
                    // only the first file found is read.
                    pathsDebitoren = Directory.EnumerateFiles(PathZeitraum, "debitoren.csv".ToLower(), SearchOption.AllDirectories)
                     .Select(file => file).ToList();

                    if (pathsDebitoren.Count > 0)
                    {
                        linesDeb = File.ReadAllLines(pathsDebitoren[0], encoding).ToList();

                        foreach (var zeile in linesDeb.Skip(1))
                        {
                            // Column 0 holds the account number. When it parses as a number it is
                            // rewritten in plain form, so "010001" becomes "10001" with length 5.
                            // A non-numeric value keeps its raw length.
                            string kontoNR = zeile.Split(new[] { '\t' }).ElementAt(0).Replace("\"", string.Empty);

                            double result;
                            if (Double.TryParse(kontoNR, out result))
                            {
                                kontoNR = result.ToString();
                            }
                            // Every length goes both into the customer list and into the combined
                            // list for all personal accounts. The supplier loop below adds to the
                            // same combined list.
                            LaengeDebitoren.Add(kontoNR.Length);
                            LaengePersonenkonten.Add(kontoNR.Length);
                        }
                    }
                    pathsKreditoren = Directory.EnumerateFiles(PathZeitraum, "kreditoren.csv".ToLower(), SearchOption.AllDirectories)
                        .Select(file => file).ToList();

                    if (pathsKreditoren.Count > 0)
                    {
                        linesKred = File.ReadAllLines(pathsKreditoren[0], encoding).ToList();

                        foreach (var zeile in linesKred.Skip(1))
                        {
                            string kontoNR = zeile.Split(new[] { '\t' }).ElementAt(0).Replace("\"", string.Empty);

                            double result;
                            if (Double.TryParse(kontoNR, out result))
                            {
                                kontoNR = result.ToString();
                            }
                            LaengeKreditoren.Add(kontoNR.Length);
                            LaengePersonenkonten.Add(kontoNR.Length);
                        }
                    }
                    // Personen_Laengen receives all three length lists. If Result is false
                    // afterwards, the mandant is returned at once with an empty number, skipping
                    // the tags and the stored client file.
                    mandant.Personen_Laengen(mandant, LaengeDebitoren, LaengeKreditoren, LaengePersonenkonten);
                    if (!mandant.Result)
                    {
                        mandant.Mandantennummer = string.Empty;
                        list.Add(mandant);
                        return list;

                    }

                    LaengeDebitoren.Clear();
                    LaengeKreditoren.Clear();
                    LaengePersonenkonten.Clear();
                    pathsKreditoren.Clear();
                    linesKred.Clear();
                    pathsDebitoren.Clear();
                    linesDeb.Clear();
                    pathsSachkonten.Clear();
                    lines.Clear();
                }

                catch (Exception)
                {
                }
                #endregion
            }
            // für Novaline geforder, Zwangslänge
            if (!string.IsNullOrEmpty(mandant.LaengeSachkonten))
            {
                // Any non-empty length, however it was filled, is tagged with the literal
                // "ermittelt". An empty length leaves its tag untouched.
                mandant.Art_Laenge_Sachkonten = "ermittelt";
            }

            if (!string.IsNullOrEmpty(mandant.LaengePersonenkonten))
            {
                mandant.Art_Laenge_Personenkonten = "ermittelt";
            }

            #region lese Mandantenstamm dtb_mandant, wenn vorhanden
            //aus dtb_mandant Daten ziehen die nicht automatisch ermittelt wurden (z.b. Stpsper )
            var pathMandanten = new List<string>();
            // Runs on every path that reaches this point, including a failed manual check whose
            // ErrorResult was not "OK". All matching paths are passed on.
            pathMandanten = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories)
               .Select(file => file).ToList();

            if (pathMandanten.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, pathMandanten);
            }
            #endregion

            // The same single mandant object is returned on the success path.
            list.Add(mandant);
            return list;
        }
        /// <summary>
        /// Locates the export files under faktoren.Path_Import, then runs the readers in a fixed
        /// order, with postings last. The readers append to the lists on thirdPartyProvidersImport,
        /// which the caller owns. Each reader runs only when its file was found and its
        /// faktoren.Chk_ flag was set.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo info;
            var lines = new List<string>();
            var pathSachkonten = string.Empty;
            var pathDebitoren = string.Empty;
            var pathKreditoren = string.Empty;
            var pathAdressen = string.Empty;
            var pathBuchungen = string.Empty;

            // Cleared before any reader runs, so the entries the customer and supplier readers add
            // are the only ones present when the posting reader calls SkipKonto_Check.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // Every *.csv in all subfolders is examined. If the same file name occurs more than
            // once, the last one enumerated wins.
            foreach (var path in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                info = new FileInfo(path);
                var fileName = info.Name.ToLower();


                #region Dateien zur Konvertierung ermitteln
                // Names are compared exactly after lower-casing, unlike the Contains test in
                // CanConvert.
                if (fileName.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        pathSachkonten = info.FullName;
                    }
                }
                else if (fileName.Equals("adressen.csv"))
                {
                    // adressen.csv is read regardless of any checkbox, because the customer and
                    // supplier readers take their names and contact fields from it. If it is
                    // missing, the list stays empty and those fields stay unset.
                    lines = File.ReadAllLines(info.FullName, encoding).ToList();
                }
                else
                if (fileName.Equals("debitoren.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        pathDebitoren = info.FullName;
                    }
                }
                else
                if (fileName.Equals("kreditoren.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        pathKreditoren = info.FullName;
                    }
                }
                else
                if (fileName.Equals("buchungen.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchungen = info.FullName;
                    }
                }
                #endregion
            }
            #region Sachkonten Stammdaten
            // An empty path means the file was absent or its checkbox was off, and the reader is
            // skipped.
            if (!string.IsNullOrEmpty(pathSachkonten))
            {
                StammSachkonten(pathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Debitoren Stammdaten

            if (!string.IsNullOrEmpty(pathDebitoren))
            {
                StammDebitoren(pathDebitoren, lines, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Kreditoren Stammdaten
            if (!string.IsNullOrEmpty(pathKreditoren))
            {
                StammKreditoren(pathKreditoren, lines, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Buchungen
            // Postings are read last so that dictSkipkonten already holds the collective accounts
            // of both personal-account readers.
            if (!string.IsNullOrEmpty(pathBuchungen))
            {
                Buchungen(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
        }
        /// <summary>
        /// Builds one Sachkonto per data row of sachkonten.csv, plus an Unterkonto for rows whose
        /// converted number has a sub-account part. The lists are then de-duplicated and sorted.
        /// Row errors go through ErrorResult, which decides between skipping the row and aborting
        /// the reader.
        /// </summary>
        private void StammSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData returns the rows already split into fields on tabs. The header row is
            // skipped below, and zaehlzeile counts data rows from 1 for error reporting.
            var lines = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zaehlzeile = 0;
            foreach (var zeile in lines.Skip(1))
            {
                zaehlzeile++;
                var sachkonto = new Sachkonto();
                var unterkonto = new Unterkonto();
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.TypKonto = "S";
                    // In this reader the account number comes from column 1 and the name from
                    // column 3.
                    sachkonto.AltKonto = zeile[1].Replace("\"", string.Empty);

                    double result;
                    // Normalises a numeric account to plain form, so "0480" becomes "480" before
                    // the chart conversion. A non-numeric value is passed on unchanged.
                    if (Double.TryParse(sachkonto.AltKonto, out result))
                    {
                        sachkonto.AltKonto = result.ToString();
                    }
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    // A converted number that is not numeric is handled by the chart-change flag.
                    // Without a chart change, the account is marked rejected and collected in the
                    // static hint list on ThirdPartyProvidersImport, not on the instance passed
                    // in. With a chart change, it is dropped without a trace.
                    if (!Double.TryParse(sachkonto.KONTO, out result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }
                    sachkonto.KURZBEZ = zeile[3].Replace("\"", string.Empty);
                    sachkonto.BEZEICHNUNG = zeile[3].Replace("\"", string.Empty);

                    // A converted number with a dot part, such as "1200.1", is split. KONTO keeps
                    // "1200", an Unterkonto is created from part "1" with the ledger name, and the
                    // ledger's own short and long names are cleared.
                    var gesplittetKonto = sachkonto.KONTO.Split(new[] { '.' });
                    if (gesplittetKonto.Length > 1)
                    {
                        sachkonto.KONTO = gesplittetKonto[0];

                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, gesplittetKonto[1], sachkonto.BEZEICHNUNG, gesplittetKonto[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";

                    }
                    // Only numeric account numbers are extended.
                    if (Double.TryParse(sachkonto.KONTO, out result))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    // The ledger account is always added. Its Unterkonto is kept only when its
                    // SATZARTUKTO is "UK".
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception e)
                {
                    // An "OK" from ErrorResult skips just this row. Any other answer returns at
                    // once, which also skips the de-duplication and sorting below, so the lists
                    // stay in input order.
                    if (sachkonto.ErrorResult(e, zaehlzeile).ToString() == "OK") continue;
                    else return;
                }
            }
            lines.Clear();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            // Sorts numerically through Int64, so "900" comes before "1200". These conversions run
            // outside the try, so a KONTO that is not an integer string throws to the caller.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account and then by their own number, both compared
            // numerically.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }
        /// <summary>
        /// Builds one customer per data row. The columns used are 0 for the account number, 3 for
        /// the key into adressen.csv, and 11 for the collective account. An account outside the
        /// configured customer range either becomes a hint entry or stops the reader, depending on
        /// Error_Multiplizieren. Its collective account is recorded as a skip account for the
        /// posting reader.
        /// </summary>
        private void StammDebitoren(string path, List<string> ListeAdressen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            var lines = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zaehlzeile = 0;
            foreach (var zeile in lines.Skip(1))
            {
                zaehlzeile++;
                var personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.TypKonto = "D";
                    // Column 3 is matched against column 0 of adressen.csv, not the account number
                    // itself.
                    var altKontoAdressen = zeile[3].Replace("\"", string.Empty);
                    personenkonto.AltKonto = zeile[0].Replace("\"", string.Empty);

                    double result;
                    if (Double.TryParse(personenkonto.AltKonto, out result))
                    {
                        personenkonto.AltKonto = result.ToString();
                    }
                    // Numbers that do not convert to a numeric string are handled exactly as in
                    // the ledger reader: rejected into the static hint list without a chart
                    // change, and silently dropped with one.
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (!Double.TryParse(personenkonto.KONTO, out result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        continue;
                    }


                    // A multiplier above 1 scales the number, for example 10001 × 10 = 100010. The
                    // range check that follows is applied to the scaled value.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Compared against the customer range from faktoren. When Error_Multiplizieren
                    // returns DialogResult.OK, the account is listed as a hint and skipped. Any
                    // other result ends the reader without sorting.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                        Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (personenkonto.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        else return;
                    }

                    #region Stammdaten $:\Temp\Ordner\Adressen.csv
                    // Linear search from index 1, skipping the header, over all address rows for
                    // every customer, so the work grows with customers × addresses. The first row
                    // whose column 0 equals the key supplies columns 2–9 and 11–18. Columns 10 and
                    // 15 are not read.
                    var zaehlzeileAdressen = 1;
                    while (zaehlzeileAdressen < ListeAdressen.Count)
                    {
                        if (altKontoAdressen == ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(0).Replace("\"", string.Empty))
                        {
                            // If a matching address row has fewer than 19 columns, ElementAt
                            // throws and the exception is swallowed. Fields assigned before the
                            // failing column are kept, and the search continues with later rows,
                            // which can overwrite them.
                            try
                            {
                                personenkonto.KURZBEZ = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(2).Replace("\"", string.Empty);
                                personenkonto.BEZEICHNUNG = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(3).Replace("\"", string.Empty);
                                personenkonto.BEZEICHNUNG2 = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(4).Replace("\"", string.Empty);
                                personenkonto.BEZEICHNUNG3 = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(5).Replace("\"", string.Empty);
                                personenkonto.STRASSE = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(6).Replace("\"", string.Empty);
                                personenkonto.PLZ = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(7).Replace("\"", string.Empty);
                                personenkonto.ORT = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(8).Replace("\"", string.Empty);
                                personenkonto.PLZPOSTFACH = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(9).Replace("\"", string.Empty);
                                personenkonto.TELEFON1 = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(11).Replace("\"", string.Empty);
                                personenkonto.TELEFAX = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(12).Replace("\"", string.Empty);
                                personenkonto.MOBIL = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(13).Replace("\"", string.Empty);
                                personenkonto.EMAIL = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(14).Replace("\"", string.Empty);
                                personenkonto.USTID = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(16).Replace("\"", string.Empty);
                                personenkonto.KUNDENNUMMER = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(17).Replace("\"", string.Empty);
                                personenkonto.WEBADRESSE = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(18).Replace("\"", string.Empty);
                                break;
                            }
                            catch (Exception exx) { }
                        }
                        zaehlzeileAdressen++;
                    }

                    #endregion

                    // The collective account from column 11 has quotes removed and, when numeric,
                    // leading zeros dropped as in the posting reader. It is stored as a skip key
                    // with value 0 before conversion, so an empty column adds the empty string as
                    // a key.
                    personenkonto.VERDICHTKONTO = zeile[11].Replace("\"", "");
                    double vk;
                    string skipKey = double.TryParse(personenkonto.VERDICHTKONTO, out vk) ? vk.ToString() : personenkonto.VERDICHTKONTO;
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(skipKey)) kontenrahmen_Alt.dictSkipkonten.Add(skipKey, 0);
                    // The collective account is converted as a ledger account. Any dot part is
                    // dropped, and only a non-empty result is extended. A non-numeric result makes
                    // Convert.ToInt64 throw into the row's ErrorResult handling.
                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    var gesplittetKonto = personenkonto.VERDICHTKONTO.Split(new[] { '.' });
                    if (gesplittetKonto.Length > 1)
                    {
                        personenkonto.VERDICHTKONTO = gesplittetKonto[0];
                    }
                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception e)
                {
                    if (personenkonto.ErrorResult(e, zaehlzeile).ToString() == "OK") continue;
                    else return;
                }
            }
            lines.Clear();
            // Numeric sort by KONTO. It is reached only when no row error aborted the loop.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Same flow as StammDebitoren, but with type "K", the supplier range from faktoren, and
        /// the collective account in column 10 instead of 11. The address lookup, rejection rules
        /// and error handling are unchanged.
        /// </summary>
        private void StammKreditoren(string path, List<string> ListeAdressen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            var lines = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zaehlzeile = 0;
            foreach (var zeile in lines.Skip(1))
            {
                zaehlzeile++;
                var personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.TypKonto = "K";
                    var altKontoAdressen = zeile[3].Replace("\"", string.Empty);
                    personenkonto.AltKonto = zeile[0].Replace("\"", string.Empty);

                    double result;
                    if (Double.TryParse(personenkonto.AltKonto, out result))
                    {
                        personenkonto.AltKonto = result.ToString();
                    }
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (!Double.TryParse(personenkonto.KONTO, out result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        continue;
                    }


                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Checked against the supplier range. The same Error_Multiplizieren choice
                    // decides between a hint entry and ending the reader.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                        Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (personenkonto.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        else return;
                    }

                    #region Stammdaten $:\Temp\Ordner\Adressen.csv
                    // Identical address lookup to the customer reader, with the same first-match
                    // rule and the same swallowing of short rows.
                    var zaehlzeileAdressen = 1;
                    while (zaehlzeileAdressen < ListeAdressen.Count)
                    {
                        if (altKontoAdressen == ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(0).Replace("\"", string.Empty))
                        {
                            try
                            {
                                personenkonto.KURZBEZ = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(2).Replace("\"", string.Empty);
                                personenkonto.BEZEICHNUNG = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(3).Replace("\"", string.Empty);
                                personenkonto.BEZEICHNUNG2 = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(4).Replace("\"", string.Empty);
                                personenkonto.BEZEICHNUNG3 = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(5).Replace("\"", string.Empty);
                                personenkonto.STRASSE = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(6).Replace("\"", string.Empty);
                                personenkonto.PLZ = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(7).Replace("\"", string.Empty);
                                personenkonto.ORT = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(8).Replace("\"", string.Empty);
                                personenkonto.PLZPOSTFACH = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(9).Replace("\"", string.Empty);
                                personenkonto.TELEFON1 = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(11).Replace("\"", string.Empty);
                                personenkonto.TELEFAX = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(12).Replace("\"", string.Empty);
                                personenkonto.MOBIL = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(13).Replace("\"", string.Empty);
                                personenkonto.EMAIL = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(14).Replace("\"", string.Empty);
                                personenkonto.USTID = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(16).Replace("\"", string.Empty);
                                personenkonto.KUNDENNUMMER = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(17).Replace("\"", string.Empty);
                                personenkonto.WEBADRESSE = ListeAdressen[zaehlzeileAdressen].Split(new[] { '\t' }).ElementAt(18).Replace("\"", string.Empty);
                                break;
                            }
                            catch (Exception exx) { }
                        }
                        zaehlzeileAdressen++;
                    }

                    #endregion

                    // Column 10 is the supplier's collective account. It is added to
                    // dictSkipkonten, without leading zeros when numeric, so that postings on it
                    // are checked by the posting reader.
                    personenkonto.VERDICHTKONTO = zeile[10].Replace("\"", "");
                    double vk;
                    string skipKey = double.TryParse(personenkonto.VERDICHTKONTO, out vk) ? vk.ToString() : personenkonto.VERDICHTKONTO;
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(skipKey)) kontenrahmen_Alt.dictSkipkonten.Add(skipKey, 0);
                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    var gesplittetKonto = personenkonto.VERDICHTKONTO.Split(new[] { '.' });
                    if (gesplittetKonto.Length > 1)
                    {
                        personenkonto.VERDICHTKONTO = gesplittetKonto[0];
                    }
                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception e)
                {
                    if (personenkonto.ErrorResult(e, zaehlzeile).ToString() == "OK") continue;
                    else return;
                }
            }
            lines.Clear();
            // Numeric sort by KONTO. It is skipped when a row error returned early.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Turns each row of buchungen.csv into a Buchung. The columns used are 2 for the sort
        /// number, 5 for the document date, 6 for the document number, 8 for the account, 10 for
        /// the tax account, 14 for the text, 15 for the amount, 17 for the second amount, 19 for
        /// the sign flag and 23 for the fiscal month. Bookings are collected locally and handed
        /// over only after the whole file is read. Every booking with a tax account is followed
        /// immediately by a tax booking.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var buchungsliste = new List<Buchung>();
            var lines = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zaehlzeile = 0;
            foreach (var zeile in lines.Skip(1))
            {
                zaehlzeile++;
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.SortNumber = zeile[2].Replace("\"", "");

                    buchung.AltKonto = zeile[8].Replace("\"", "");

                    double res_Konto;
                    // Normalises a numeric account, so "01200" becomes "1200". The second TryParse
                    // then decides whether SkipKonto_Check gets the Int64 form or the raw text.
                    if (Double.TryParse(buchung.AltKonto, out res_Konto)) { buchung.AltKonto = res_Konto.ToString(); }

                    var skip_konto = false;

                    if (Double.TryParse(buchung.AltKonto, out res_Konto))
                    {
                        skip_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip_konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }


                    // Postings on a skip account are dropped before any further conversion. The
                    // collective accounts added by the personal-account readers are among the keys
                    // in dictSkipkonten at this point.
                    if (skip_konto)
                    {
                        continue;
                    }

                    // Ermitteln_Konto receives the row's empty Unterkonto and sets Abgelehnt on
                    // bookings it cannot map. Those go to the static hint list instead of the
                    // result.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.BELEGDATUM = zeile[5].Replace("\"", "");
                    // The document date is parsed with the current culture before the check. A
                    // malformed date throws into the row's ErrorResult handling.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    // Column 23 is the fiscal period. A value of 0 is mapped to 1, so those
                    // postings fall into the first fiscal month.
                    buchung.WjMonat = Convert.ToInt32(zeile[23].Replace("\"", string.Empty));
                    if (buchung.WjMonat == 0) { buchung.WjMonat = 1; }

                    // The posting date is the date faktoren.BuchungsMonat returns for the fiscal
                    // month, stored as a short date string. The calendar month and year are then
                    // read back from it.
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    // WjMonat is overwritten with the calendar month of the posting date. From
                    // here on it no longer holds the column 23 value whenever BuchungsMonat
                    // returns a date in a different month.
                    buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;

                    buchung.BELEGNR = zeile[6].Replace("\"", "");
                    // Every ';' is removed from the posting text.
                    buchung.BUCHUNGSTEXT = zeile[14].Replace("\"", "").Replace(";", "");


                    buchung.BetragVorzeichen = zeile[19].Replace("\"", "");
                    buchung.BETRAG = Convert.ToDouble(zeile[15].Replace("\"", ""));
                    if (buchung.BetragVorzeichen == "0")
                    {
                        buchung.BETRAG = buchung.BETRAG * -1;

                    }
                    // Zero-amount rows are dropped here, before the tax booking, so they never
                    // produce a tax booking either.
                    if (buchung.BETRAG == 0) continue;


                    // Every 'S' in the tax-account column is removed, so "S1576" becomes "1576".
                    // An empty result means the posting gets no tax booking.
                    buchung.BU_FREIESFELD11 = zeile[10].Replace("\"", "").Replace("S", "");
                    if (buchung.BU_FREIESFELD11 != "")
                    {
                        buchung.BU_FREIESFELD11 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.BU_FREIESFELD11, faktoren.KrWechselAktiv);
                        // The sub-account split looks at the converted tax account. When it has a
                        // dot part, UnterkontoBuchungErmitteln is called with its two halves and
                        // BU_FREIESFELD11 is replaced by the resulting unterkonto.KONTO.
                        var gesplittetKonto = buchung.BU_FREIESFELD11.Split(new[] { '.' });
                        if (gesplittetKonto.Length > 1)
                        {
                            unterkonto.UnterkontoBuchungErmitteln(gesplittetKonto[0], gesplittetKonto[1]);
                            buchung.BU_FREIESFELD11 = unterkonto.KONTO;

                        }
                    }

                    double bruttoBetrag;
                    // Column 17 is stored in BU_FREIESFELD12, with the same sign rule as the
                    // amount. If the column is empty or not a number, the field keeps whatever the
                    // new Buchung holds, and BuchungSteuerkonten later converts that value.
                    if (!string.IsNullOrEmpty(zeile[17].Replace("\"", "")))
                    {
                        if (Double.TryParse(zeile[17].Replace("\"", ""), out bruttoBetrag))
                        {
                            buchung.BU_FREIESFELD12 = bruttoBetrag.ToString();
                            if (buchung.BetragVorzeichen == "0")
                            {
                                buchung.BU_FREIESFELD12 = (bruttoBetrag * -1).ToString();

                            }
                        }
                    }
                    // The old account number (AltKonto) is compared with the three configured
                    // balance carry-forward accounts. A match makes that account the counter
                    // account, sets key "7" and copies the amount into BetragSaldovortrag. Every
                    // other posting gets the clearing account and key "4". A non-numeric AltKonto
                    // throws here into ErrorResult.
                    if (Convert.ToInt64(buchung.AltKonto) == faktoren.Neu_Skr_Sv_Sach)
                    {
                       buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.AltKonto) == faktoren.Neu_Skr_Sv_Deb)
                    {
                       buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.AltKonto) == faktoren.Neu_Skr_Sv_Kred)
                    {
                       buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                       buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }


                    // The main booking is added before its tax booking, so the tax booking always
                    // follows it directly in the list.
                    buchungsliste.Add(buchung);

                    if (buchung.BU_FREIESFELD11 != "")
                    {
                        BuchungSteuerkonten(buchung, buchungsliste, kontenrahmen_Alt, faktoren);
                    }
                }
                catch (Exception e)
                {
                    // An answer other than "OK" returns at once, so Buchungen_Einzeln_BSL4 is
                    // never called and none of the postings read so far are delivered.
                    if (buchung.ErrorResult(e, zaehlzeile).ToString() == "OK") continue;
                    else return;
                }
            }
            lines.Clear();
            // The complete list, including the tax bookings, is handed over in one call after the
            // loop.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungsliste, faktoren);
        }
        /// <summary>
        /// Appends a copy of the booking that carries the tax part. The copy is posted on the tax
        /// account against the clearing account, using the amount stored in BU_FREIESFELD12. It
        /// runs inside the caller's try, so an exception here is reported for the current row after
        /// the main booking has already been added.
        /// </summary>
        private void BuchungSteuerkonten(Buchung buchung, List<Buchung> buchungsliste, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            Buchung s = new Buchung(buchung);

            // An AltKonto of "0" marks the copy as having no old account number. That value is
            // also what NEU_KontoNummernErweiternKonto receives.
            s.AltKonto = "0";
            s.KONTO = s.BU_FREIESFELD11;
            // The tax account was already passed through Konverter_Konto_Buchungen in Buchungen
            // and is used as it is.

            // A converted tax account that is not an integer string makes Convert.ToInt64 throw,
            // and the copy is then never added.
            s.NEU_KontoNummernErweiternKonto(Convert.ToInt64(s.KONTO), s.AltKonto, faktoren);

            // The counter account is always the clearing account, even when the main booking was a
            // carry-forward posting.
            s.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            // The amount comes from the sign-adjusted column 17 value. The main booking's BETRAG
            // is not changed.
            s.BETRAG = Convert.ToDouble(s.BU_FREIESFELD12);

            buchungsliste.Add(s);

        }
    }
}
