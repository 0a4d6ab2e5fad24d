/*
 * Recognises a folder of semicolon-separated text exports that an index.xml describes, and turns
 * it into client master data, ledger and person account masters, balances and single postings for
 * the target system. CanConvert and SetControls decide whether this provider applies.
 * MandantenstammAusWirtschaftsjahr then reads the company name, place, fiscal year and account
 * number lengths. DatenEinlesen loads everything else. The readers never hard-code column
 * positions: DatenfelderErmitteln fills the column dictionaries on ThirdPartyProvidersImport from
 * index.xml first. Verdichtungen1 must run before the master and posting readers, because it
 * builds Dict_Verdichtung and kontenrahmen_Alt.dictSkipkonten, which those readers consult.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Microsoft Dynamics Navision
    /// Business Central
    /// </summary>
    internal class MicrosoftDynamicsBTR : IThirdPartyProvider
    {
        #region Parameter für Datenaufbereiten

        /// <summary>
        /// A constant processing type reported through the interface. The postings built here are
        /// later handed to Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// The text encoding for every file this class opens: the account lookups in
        /// MandantenstammAusWirtschaftsjahr, PrepareData for the master files, and both
        /// StreamReaders over the posting file. It defaults to UTF-8, and the setter lets the host
        /// change it before any reading starts.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        // Schalter Anlagenbuchhaltung
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;

        // Schalter Buchungen
        public bool chk_Buchungen_Enabled => true;
        /// <summary>
        /// Bookings are reported as enabled and checked. DatenEinlesen reads the posting file
        /// whenever it exists and never consults a bookings flag.
        /// </summary>
        public bool chk_Buchungen_Checked => true;

        // Schalter Debitoren
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;

        // Schalter Finanzbuchalltung
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;

        // Schalter Kreditoren
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;

        // Sachkontenrahmen erkennen
        public bool chk_Mandant_Enabled => false;
        /// <summary>
        /// The client detection switch is reported as checked while Enabled is false.
        /// </summary>
        public bool chk_Mandant_Checked => true;

        // Schalter Opliste erstellen
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;

        // Schalter Sachkonten
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;

        // Schalter Salden einlesen
        public bool chk_SaldenListen_Enabled => true;
        public bool chk_SaldenListen_Checked => true;

        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => false;

        public bool skipKonten_Standard => false;

        /// <summary>
        /// Person account prefixes can only be prepended; replacing is reported as disabled. The
        /// readers prepend faktoren.Praefix_Debitor or faktoren.Praefix_Kreditor whenever
        /// faktoren.Praefix_Personen_Voranstellen is set.
        /// </summary>
        public bool Praefix_Freischalten => true;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => true;
        /// <summary>
        /// The default prefix values offered for customers and suppliers.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 1;
        public int Praefix_Txt_Kreditoren_Value => 7;

        #endregion

        /// <summary>
        /// BTR Microsoft Dynamics Navision Format
        /// </summary>
        public string NameDerKlasse => ToString();

        // Sachposten
        // Sachkonten der Buchhaler (oBuha)
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Microsoft Dynamics + Navision
            bool result = false;

            // Zu prüfende Dateien
            string muster_1 = "03_sachposten.txt";
            // This name is matched with Contains, so any file whose lower-cased name includes it
            // counts, for example index.xml. The posting file name must match muster_1 exactly
            // after lower-casing.
            string muster_2 = "index";

            bool muster_1_bool = false;
            bool muster_2_bool = false;

            foreach (string datei in FremdanbieterInfos)
            {
                // Only the Name of the FileInfo is used, so the entries may be full paths or bare
                // file names. The directory part never takes part in the match.
                FileInfo fileInfo = new FileInfo(datei);

                // Sachposten
                if (fileInfo.Name.ToLower().Equals(muster_1))
                {
                    muster_1_bool = true;
                }
                // index
                if (fileInfo.Name.ToLower().Contains(muster_2))
                {
                    muster_2_bool = true;
                }
            }

            // Both flags must be set, so the folder needs the posting file and an index file.
            // Their order in the input and any duplicates make no difference.
            if (muster_1_bool && muster_2_bool)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Vorkonfigurierte Formate
        /// </summary>
        /// <returns></returns>
        public List<string> EmbeddedProvider()
        {
            // This is the only preconfigured format. SetControls compares the requested provider
            // name against this list.
            return new List<string>() 
            { 
                "MicrosoftDynamicsBTR" 
            };
        }

        /// <summary>
        /// Suche nach Vorkonfigurierten Formaten
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <returns></returns>
        public bool SetControls(string ProviderName)
        {
            bool FoundControls = false;

            // The comparison is ordinal and case-sensitive, so "microsoftdynamicsbtr" returns
            // false. The loop stops at the first equal entry.
            foreach (var i in EmbeddedProvider())
            {
                if (i == ProviderName)
                {
                    FoundControls = true;
                    break;
                }
            }

            return FoundControls;
        }

        /// <summary>
        /// Returns a list that always holds exactly one Mandantenstamm, whichever path ends the
        /// method. The faktoren argument is replaced by a new local instance further down, so the
        /// caller's object is never changed here. The column dictionaries it fills live on a local
        /// ThirdPartyProvidersImport and are used only for the ledger column lookup in this method.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            List<Mandantenstamm> mandantenstamm_List = new List<Mandantenstamm>();

            // Name des 04_debitor.txt
            string muster_debitor = "04_debitor.txt";
            // Name des 06_kreditor.txt
            string muster_kreditor = "06_kreditor.txt";
            // Name des 02_sachkonto.txt
            string muster_sachkonto = "02_sachkonto.txt";

            // Instanz der index.xml
            FileInfo fi;

            // Instanz fals alte Dateien noch im Ordner existieren
            Analyse analyse = new Analyse();

            // Instanz Mandantenstamm
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // Gibt der Benutzer vor, dass er Microsoft Dynamics Navision verwenden will
            if (ErkennungArt == "manuell")
            {
                // In manual mode, FremdanbieterCheckManuell decides Result for the chosen provider
                // and folder. In automatic mode, recognition has already happened and Result is
                // simply set to true.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            if (!mandantenstamm.Result)
            {
                // A failed check returns early with an empty Mandantennummer only when ErrorResult
                // answers "OK". Any other answer falls through to the final Add, which returns the
                // entry exactly as the check left it.
                if ($"{analyse.ErrorResult(ProviderName)}".Equals("OK"))
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm_List.Add(mandantenstamm);
                    return mandantenstamm_List;
                }
            }
            else
            {
                #region Erkennung im Ordner, hier aber sehr schön strukturiert
                // Recursive search below PathZeitraum. The pattern is already lower case, so
                // ToLower changes nothing. More than one hit means several exports, for example
                // several years, lie under the chosen folder.
                List<string> FileIndex_List = new List<string>(Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories));

                // Wenn in einem Ordner weitere Ordner sind, muss das Jahr eingegrenzt werden
                if (FileIndex_List.Count > 1)
                {
                    $"{ mandantenstamm.Error_AnzahlJahre_Result(FileIndex_List.Count, NameDerKlasse.Split('.').Last())}".ToString();
                    // Returns an entry with Result false and an empty Mandantennummer. Nothing
                    // else is read in that case.
                    FileIndex_List.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstamm_List.Add(mandantenstamm);
                    return mandantenstamm_List;
                }
                #endregion

                // Mandantennummer wird generiert, desweidteren für spätere Funktionen wird die Distanz zwischen
                // zwei Konten ermittel
                faktoren = new Faktoren();
                // Instanz ThirdParty
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                // Angezeigte Faktoren aus dem Formular zum prüfen, ermitteln oder wenn vorhanden einlesen
                faktoren.Path_Import = PathZeitraum;

                // Dict füllen
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                // Kopfdaten und Zeitraum aus index.xml einlesen
                string path = FileIndex_List.FirstOrDefault();

                // The column dictionaries were filled just before by DatenfelderErmitteln, whose
                // Path_Import was set to PathZeitraum so it searches the same folder. When no
                // index.xml exists, path is null. File.Exists then returns false and both header
                // blocks are skipped, leaving name, place and fiscal year unset.
                if (File.Exists(path))
                {
                    fi = new FileInfo(path);

                    List<string> intermediate = new List<string>();

                    XmlDocument doc = new XmlDocument();
                    doc.Load(fi.FullName);

                    // Header data comes from every DataSupplier element. Because the loop below
                    // overwrites the same fields, the last DataSupplier in the document wins.
                    XmlNodeList FirmenNamen = doc.DocumentElement.GetElementsByTagName("DataSupplier");


                    for (int i = 0; i < FirmenNamen.Count; i++)
                    {
                        // Removing every "/" turns each closing tag into an opening one, so
                        // "</Name>" becomes "<Name>". That lets the Split below cut the values
                        // out. A "/" inside the company name is lost as well.
                        intermediate.Add(FirmenNamen[i].InnerXml.Replace("/", ""));
                    }


                    for (int i = 0; i < intermediate.Count; i++)
                    {
                        string[] hilfsfeld = { "<Name>", "<Location>", "<Comment>" };
                        // Worked example: "<Name>A &amp;
                        // B<Name><Location>Town<Location><Comment>x<Comment>" splits into "", "A
                        // &amp; B", "", "Town", "", "x", "". So index 1 is the name and index 3 is
                        // the place. If an element is missing, the index is out of range, and no
                        // try encloses this block, so the exception leaves the method.
                        string[] HilfsFeldSplit = intermediate[i].Split(hilfsfeld, StringSplitOptions.None);

                        // InnerXml keeps entity escaping, so an ampersand arrives as "&amp;". It
                        // is replaced by the word "und", giving "A und B".
                        string Firma = HilfsFeldSplit[1].Replace("&amp;", "und");
                        string Ort = HilfsFeldSplit[3];

                        mandantenstamm.Name1 = Firma;
                        mandantenstamm.Kurzbezeichnung = Firma;
                        mandantenstamm.Ort = Ort;

                        // PathOriginalFibu points at the folder that holds index.xml, not at
                        // PathZeitraum itself.
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;

                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }


                }              


                // index.xml Werte aus der Datei ermitteln
                if (File.Exists(path))
                {
                    // Any exception in this second pass over index.xml shows a message box and
                    // then continues with the account length detection. The fiscal year fields
                    // stay unset in that case.
                    try
                    {
                        // Urls
                        List<string> urlList = new List<string>();

                        // Verzeichnis festlegen
                        fi = new FileInfo(path);
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;

                        // XML Instanzieren
                        XmlDocument doc = new XmlDocument();

                        // URL ermitteln
                        try
                        {
                            doc.Load(fi.FullName);

                            XmlNodeList BODYID = doc.DocumentElement.GetElementsByTagName("URL");

                            // Every URL element anywhere in the document is collected and sorted
                            // ascending. A load failure leaves the list empty, silently, and then
                            // no fiscal year is found.
                            for (int i = 0; i < BODYID.Count; i++)
                            {
                                urlList.Add(BODYID[i].InnerXml);
                            }
                            urlList = urlList.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {

                        }

                        Zeitraum zeitraum = new Zeitraum();

                        List<Zeitraum> ZeitraumAll = new List<Zeitraum>();
                        doc = new XmlDocument();
                        doc.Load(fi.FullName);
                        // The document is loaded again. Each Table under Media is matched against
                        // the sorted URLs, so tables are visited in URL order rather than document
                        // order.
                        XmlNodeList BODYID2 = doc.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            for (int i = 0; i < urlList.Count; i++)
                            {
                                foreach (XmlNode item in BODYID2)
                                {
                                    // A Table without a URL child makes InnerText throw. The catch
                                    // around the whole loop then ends the search, keeping whatever
                                    // periods were already collected.
                                    if (item.SelectSingleNode("URL").InnerText == urlList[i])
                                    {
                                        XmlNode validity = item.SelectSingleNode("Validity");

                                        if (validity != null)
                                        {
                                            try
                                            {
                                                // Takes the first child of Validity that has both
                                                // From and To. Children lacking either are skipped
                                                // by continue, and the break stops after one valid
                                                // period per table.
                                                foreach (XmlNode item2 in validity.ChildNodes)
                                                {
                                                    zeitraum = new Zeitraum();
                                                    zeitraum.Datei = urlList[i];
                                                    try
                                                    {
                                                        zeitraum.Anfang = item2.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = item2.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }

                                                    ZeitraumAll.Add(zeitraum);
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

                        List<string> von_bis = new List<string>();


                        // Only the first collected period is used. That is the validity of the
                        // alphabetically first URL that has one; for example, 02_sachkonto.txt
                        // precedes 03_sachposten.txt.
                        if (ZeitraumAll.Count > 0)
                        {
                            foreach (Zeitraum z in ZeitraumAll)
                            {
                                von_bis.Add(z.Anfang + ";" + z.Ende);
                                break;
                            }



                            string[] hilf = von_bis[0].Split(';');

                            // Under de-DE the "/" in a format means the date separator ".". So
                            // "01.01.2023" matches "dd/MM/yyyy". The other formats accept variants
                            // with times.
                            string[] formats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss",
                                                "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt",
                                                "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"};

                            DateTime date;
                            if (DateTime.TryParseExact(hilf[0].ToString(), formats, new CultureInfo("de-DE"),
                                                            DateTimeStyles.None, out date))
                            {
                                // The substring positions assume a two-digit day and month, as in
                                // dd.MM.yyyy: "01.01.2023" gives Tag "01", Monat "01", Jahr
                                // "2023". The end date is cut at the same positions without being
                                // parsed itself.
                                mandantenstamm.WjBeginn = hilf[0];
                                mandantenstamm.WjBeginnTag = hilf[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = hilf[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = hilf[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEnde = hilf[1];
                                mandantenstamm.WjEndeTag = hilf[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = hilf[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = hilf[1].Substring(6, 4);
                            }
                            else
                            {
                                // Otherwise the value is treated as compact yyyyMMdd. "20230101"
                                // gives Jahr "2023", Monat "01", Tag "01", and WjBeginn is rebuilt
                                // as "01.01.2023". A shorter value throws and reaches the message
                                // box below.
                                mandantenstamm.WjBeginnTag = hilf[0].Substring(6, 2);
                                mandantenstamm.WjBeginnMonat = hilf[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = hilf[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEndeTag = hilf[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = hilf[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = hilf[1].Substring(0, 4);
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr",
                                MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }

                #region Erkennung Kontennummernlänge anhand Konto < 5000
                // Any exception, such as a non-numeric account number, a line with a single
                // field, or an empty length, is shown and abandons the rest of the region,
                // including the person account lengths and the length question.
                try
                {
                    // Konten
                    List<string> path_sachkonten = new List<string>();

                    List<string> txt_sachkonten = new List<string>();

                    // Instanziert von Dateien
                    path_sachkonten = new List<string>(Directory.EnumerateFiles(PathZeitraum, muster_sachkonto.Replace(" ", string.Empty).ToLower(), System.IO.SearchOption.AllDirectories));

                    // Kann die 02_sachkonto.txt nicht gefunden werden, wird versucht die sachkonto .txt zu finden
                    if (path_sachkonten.Count == 0)
                    {
                        // A fallback for an export whose ledger file name contains a space before
                        // the extension.
                        path_sachkonten = new List<string>(Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), System.IO.SearchOption.AllDirectories));
                    }

                    #region Sachkonten
                    if (path_sachkonten.Count > 0)
                    {
                        #region Ermittlen Felder per Dict
                        // Default column positions are used when the dictionary has no entry:
                        // number in column 0, name in column 1.
                        int Feld_Name = 1;
                        int Feld_Nr = 0;

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out int Spalte))
                        {
                            Feld_Name = Spalte;
                        }
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int Spalte_Nr))
                        {
                            Feld_Nr = Spalte_Nr;
                        }
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out int Spalte_Nr2))
                        {
                            Feld_Nr = Spalte_Nr2;
                        }
                        #endregion

                        #region Bank
                        string Bank = string.Empty;
                        string Bank2 = string.Empty;
                        string Bank3 = string.Empty;
                        string RR = string.Empty;
                        string Bilanzeroeffnung = string.Empty;
                        string SVKo = string.Empty;
                        string VerbDlk = string.Empty;

                        // The whole ledger file is read at once. Each of the searches below scans
                        // it from the top and keeps only the first matching line.
                        txt_sachkonten = File.ReadAllLines(path_sachkonten[0], encoding).ToList();

                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            // Summe Skr04 ensprich 1
                            // Summe Art addiert Nr + Art - da beides Summen ensprechen der Unterkontosumme im Bestand
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // Summe Skr03 ensprich 2
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    // Summary and heading lines are skipped. That is the case when
                                    // column 1 contains "summe", or when column 2 exists and
                                    // contains "summe" or "ueberschrift". Every test is
                                    // case-insensitive after removing straight quotes. Column 1 is
                                    // always tested at index 1, whatever Feld_Name says.
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // Matches account names that start with "bank", for example "Bank
                                // Sparkasse", after quotes and typographic quotes are removed and
                                // the text is lower-cased.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    Bank = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    // The Int64 round trip drops leading zeros, so "01800" becomes
                                    // "1800". A number with letters or a dot throws and ends the
                                    // whole region through the catch, which shows it.
                                    Bank = System.Convert.ToString(System.Convert.ToInt64(Bank));
                                    break;
                                }
                            }
                        }
                        #endregion

                        #region FORD LUL
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            // Summe Skr04 ensprich 1
                            // Summe Art addiert Nr + Art - da beides Summen ensprechen der Unterkontosumme im Bestand
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // Summe Skr03 ensprich 2
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // The same scan as for Bank, but for names starting with "ford
                                // lul". The number goes into Bank3.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                                {
                                    Bank3 = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    Bank3 = System.Convert.ToString(System.Convert.ToInt64(Bank3));
                                    break;
                                }
                            }
                        }
                        #endregion

                        #region GELDTRANSIT
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            // Summe Skr04 ensprich 1
                            // Summe Art addiert Nr + Art - da beides Summen ensprechen der Unterkontosumme im Bestand
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // Summe Skr03 ensprich 2
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // Names starting with "geldtransit" fill Bank2. Only the first
                                // match counts.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    Bank2 = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    Bank2 = System.Convert.ToString(System.Convert.ToInt64(Bank2));
                                    break;
                                }
                            }
                        }
                        #endregion

                        #region Kasse
                        // Geldkonten
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            // Summe Skr04 ensprich 1
                            // Summe Art addiert Nr + Art - da beides Summen ensprechen der Unterkontosumme im Bestand
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // Summe Skr03 ensprich 2
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // Names starting with "kasse" fill RR. Typographic quotes are
                                // removed before and after lower-casing.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                                {
                                    RR = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    RR = System.Convert.ToString(System.Convert.ToInt64(RR));
                                    break;
                                }
                            }

                        }
                        #endregion

                        #region Entgelt Erworb Konz
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // Names starting with "entgelt erworb konz" fill SVKo.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                                {
                                    SVKo = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    SVKo = System.Convert.ToString(System.Convert.ToInt64(SVKo));
                                    break;
                                }
                            }
                        }
                        #endregion

                        #region EDV Software
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // Names starting with "edv-software" write into SVKo.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                                {
                                    SVKo = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    SVKo = System.Convert.ToString(System.Convert.ToInt64(SVKo));
                                    break;
                                }
                            }
                        }
                        #endregion

                        #region Bilanzeroeffnungskonto
                        // Sachverhalte
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            // Summe Skr04 ensprich 1
                            // Summe Art addiert Nr + Art - da beides Summen ensprechen der Unterkontosumme im Bestand
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // Summe Skr03 ensprich 2
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // The balance opening account is found by a name starting with
                                // "bilanzeroeffnungskonto".
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto"))
                                {
                                    Bilanzeroeffnung = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    Bilanzeroeffnung = System.Convert.ToString(System.Convert.ToInt64(Bilanzeroeffnung));
                                    break;
                                }
                            }
                        }
                        #endregion

                        #region VerbDlk LUL
                        // Geldkonten
                        for (int i = 0; i < txt_sachkonten.Count; i++)
                        {
                            // Summe Skr04 ensprich 1
                            // Summe Art addiert Nr + Art - da beides Summen ensprechen der Unterkontosumme im Bestand
                            if (!txt_sachkonten[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // Summe Skr03 ensprich 2
                                if (txt_sachkonten[i].Split(';').Count() > 2)
                                {
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) continue;
                                    if (txt_sachkonten[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")) continue;
                                }

                                // Names starting with "verbdlk lul" fill VerbDlk.
                                if (txt_sachkonten[i].Split(';').ElementAt(Feld_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul"))
                                {
                                    VerbDlk = txt_sachkonten[i].Split(';').ElementAt(Feld_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    VerbDlk = System.Convert.ToString(System.Convert.ToInt64(VerbDlk));
                                    break;
                                }
                            }

                        }
                        #endregion

                        // SkrParameter receives the found numbers in this fixed order: bank, ford
                        // lul, geldtransit, kasse, SVKo, opening account, VerbDlk. Any account
                        // that was not found arrives as string.Empty.
                        mandantenstamm.SkrParameter(mandantenstamm, Bank, Bank3, Bank2, RR, SVKo, Bilanzeroeffnung,
                            VerbDlk);

                        // The length counts as determined only when SkrParameter left
                        // LaengeSachkonten filled.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }
                    #endregion

                    #region Personenkonten
                    List<string> Kontostand_Debitoren_Eingelesen = new List<string>();

                    List<int> Length_Sachkonto = new List<int>();
                    List<int> Length_Debitoren = new List<int>();
                    List<int> Length_Kreditoren = new List<int>();

                    // Debitoren
                    path_sachkonten = new List<string>(Directory.EnumerateFiles(PathZeitraum, muster_debitor.ToLower(), System.IO.SearchOption.AllDirectories));
                    if (path_sachkonten.Count > 0)
                    {
                        Kontostand_Debitoren_Eingelesen = File.ReadAllLines(path_sachkonten[0], encoding).ToList();

                        for (int i = 0; i < Kontostand_Debitoren_Eingelesen.Count; i++)
                        {
                            // The first field of every customer line is the account number. A
                            // numeric value is reformatted, which drops leading zeros: "010000"
                            // becomes "10000", length 5. Text such as "D100" keeps its length of
                            // 4. Length_Sachkonto collects customer and supplier lengths together.
                            var KtoZeichen = Kontostand_Debitoren_Eingelesen[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            if (Double.TryParse(KtoZeichen, out double parsedValue)) KtoZeichen = parsedValue.ToString();
                            Length_Sachkonto.Add(KtoZeichen.Length);
                            Length_Debitoren.Add(KtoZeichen.Length);
                        }
                    }

                    // Kreditoren
                    path_sachkonten.Clear();
                    // The path and line lists are reused for the supplier file.
                    Kontostand_Debitoren_Eingelesen.Clear();
                    path_sachkonten = new List<string>(Directory.EnumerateFiles(PathZeitraum, muster_kreditor.ToLower(), System.IO.SearchOption.AllDirectories));
                    if (path_sachkonten.Count > 0)
                    {
                        Kontostand_Debitoren_Eingelesen = File.ReadAllLines(path_sachkonten[0], encoding).ToList();
                        for (int i = 0; i < Kontostand_Debitoren_Eingelesen.Count; i++)
                        {
                            var KtoZeichen = Kontostand_Debitoren_Eingelesen[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            if (Double.TryParse(KtoZeichen, out double parsedValue)) KtoZeichen = parsedValue.ToString();
                            Length_Sachkonto.Add(KtoZeichen.Length);
                            Length_Kreditoren.Add(KtoZeichen.Length);
                        }
                    }
                    // Personen_Laengen evaluates the three length lists and may clear Result. In
                    // that case an entry with an empty Mandantennummer is returned below.
                    mandantenstamm.Personen_Laengen(mandantenstamm, Length_Debitoren, Length_Kreditoren, Length_Sachkonto);

                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        mandantenstamm_List.Add(mandantenstamm);
                        return mandantenstamm_List;
                    }

                    // With 4-digit person accounts such as 1234, the user must confirm. An empty
                    // LaengePersonenkonten makes ToInt32 throw, and the catch then shows it and
                    // skips the question.
                    if (System.Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        DialogResult result = MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\n" +
                            "Bitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?",
                                "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk);

                        // Yes keeps the detected entry and only clears the working lists.
                        if (result == DialogResult.Yes)
                        {
                            Kontostand_Debitoren_Eingelesen.Clear();
                            Length_Sachkonto.Clear();
                            Length_Debitoren.Clear();
                            Length_Kreditoren.Clear();

                            path_sachkonten.Clear();
                            txt_sachkonten.Clear();
                        }
                        else
                        {
                            Kontostand_Debitoren_Eingelesen.Clear();
                            Length_Sachkonto.Clear();
                            Length_Debitoren.Clear();
                            Length_Kreditoren.Clear();

                            path_sachkonten.Clear();
                            txt_sachkonten.Clear();
                            // No returns a fresh, empty Mandantenstamm in place of everything
                            // detected so far.
                            mandantenstamm = new Mandantenstamm();
                            mandantenstamm_List.Add(mandantenstamm);
                            return mandantenstamm_List;
                        }
                    } 

                    Kontostand_Debitoren_Eingelesen.Clear();
                    Length_Sachkonto.Clear();

                    path_sachkonten.Clear();
                    txt_sachkonten.Clear();
                    #endregion
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                #endregion

                #region Alle Dateien auf dem korrekten Endungszeichen std.00.00 überprüfen
                List<string> FindKonstentotand_dtb_mandant2 = new List<string>();

                // Recursive search for dtb_mandant2.csv. When any copy exists, all found paths are
                // handed to MandantenstammGespeichert together with the detected entry.
                FindKonstentotand_dtb_mandant2 = new List<string>(Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", 
                    System.IO.SearchOption.AllDirectories));
                if (FindKonstentotand_dtb_mandant2.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, FindKonstentotand_dtb_mandant2);
                }
                #endregion
            }
            // This is the shared exit for the detection path and for a failed manual check whose
            // ErrorResult was not "OK".
            mandantenstamm_List.Add(mandantenstamm);
            return mandantenstamm_List;
        }

        /// <summary>
        /// Entry point for the actual import. It locates the four text files, rebuilds the column
        /// dictionaries, and runs the readers in a fixed order, all writing into
        /// thirdPartyProvidersImport. Person and ledger masters are read only when their faktoren
        /// flags are set. Postings are read whenever the posting file exists.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,
                                        Faktoren faktoren,
                                        Kontenrahmen kontenrahmen_Alt,
                                        Kontenrahmen kontenrahmen_Neu)
        {
            // A fresh comparison dictionary for each import. Every reader adds each EndSaldo under
            // its converted account number, and Saldenabgleich_ListeBuchung compares against it
            // after the postings.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double> { };

            #region Variablen

            // Files

            FileInfo fileinfo;

            string path_debitoren = string.Empty;
            string path_kreditoren = string.Empty;
            string path_sachkonten = string.Empty;
            string path_buchungen = string.Empty;

            // Zu prüfende Dateien
            string muster_debitor = "04_debitor.txt";
            string muster_kreditor = "06_kreditor.txt";
            string muster_sachkonto = "02_sachkonto.txt";
            string muster_buchungen = "03_sachposten.txt";
            #endregion

            #region Erkennung Konten und speichern im Pfad
            // Alle Dateien im Verzeichnis
            var fileNames = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import,
                                                "*.txt".ToLower(),
                                                System.IO.SearchOption.AllDirectories));

            // File names are lower-cased and all spaces removed, so "02_Sachkonto .txt" matches
            // "02_sachkonto.txt". If several subfolders hold the same file, the last one
            // enumerated wins.
            foreach (var item in fileNames.ToList())
            {
                fileinfo = new FileInfo(item);

                string filename = fileinfo.Name.ToLower().Replace(" ", string.Empty);

                #region Debitoren
                if (filename.Equals(muster_debitor))
                {
                    // A customer file is ignored unless Chk_Debitoren is set. Its path then stays
                    // empty and Debitorenstamm is not called.
                    if (faktoren.Chk_Debitoren)
                    {
                        path_debitoren = fileinfo.FullName;
                    }
                }
                #endregion
                #region Kreditoren
                else if (filename.Equals(muster_kreditor))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_kreditoren = fileinfo.FullName;
                    }
                }
                #endregion
                #region Sachkonten
                else if (filename.Equals(muster_sachkonto))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_sachkonten = fileinfo.FullName;
                    }
                }
                #endregion
                #region Buchungszeilen
                else if (filename.Equals(muster_buchungen))
                {
                    // The posting path is taken without any flag check. Verdichtungen1 and the
                    // posting reader both depend on it.
                    path_buchungen = fileinfo.FullName;
                }
                #endregion
            }
            #endregion

            // Datenfelder für jede TXT-Datei zuweisen
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
            #region Verdichtungstabelle
            // Verdichtungen
            if (!string.IsNullOrEmpty(path_buchungen))
            {
                // Must run before the master readers. It rebuilds Dict_Verdichtung, which
                // Debitorenstamm and Kreditorenstamm read for VERDICHTKONTO. It also rebuilds
                // kontenrahmen_Alt.dictSkipkonten before Sachkontenstamm and the posting reader
                // call SkipKonto_Check.
                Verdichtungen1(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #region Sachkonten
            // Sachkonten
            if (!string.IsNullOrEmpty(path_sachkonten))
            {
                // Ledger accounts are read before the person accounts. A person account with the
                // same converted number as a ledger account therefore adds into the ledger entry
                // of Dict_Abgleich_Saldenliste.
                Sachkontenstamm(path_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #region Debitoren
            // Debitoren
            if (!string.IsNullOrEmpty(path_debitoren))
            {
                Debitorenstamm(path_debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #region Kreditoren
            // Kreditoren 
            if (!string.IsNullOrEmpty(path_kreditoren))
            {
                Kreditorenstamm(path_kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #region Buchungen
            // Buchungen
            if (!string.IsNullOrEmpty(path_buchungen))
            {
                // This reads the single postings and hands them to Buchungen_Einzeln_BSL4. The
                // comparison that follows needs both the postings and the balances collected by
                // the master readers.
                Buchungen_Sachkonten_Only_Bsl4(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                // Prüfung ob die Bsl-4-Datei nicht zu abweichend von den ursprünglichen Salden ist
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
            #endregion
        }
        
        #region Spezielle Prozesse des Anbieters

        #region Instanzen Dictionaries
        /// <summary>
        /// Verdichtungstabelle
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();       
        #endregion

        #region Datenfelder ermitteln
        /// <summary>
        /// Datenfelder ermitteln
        /// Debitoren
        /// Kreditoren
        /// Sachkonten
        /// Buchungen
        /// </summary>
        /// <param name="Analysedatei"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren"></param>
        private void DatenfelderErmitteln(string Analysedatei,
                                        ThirdPartyProvidersImport thirdPartyProvidersImport,
                                        Faktoren faktoren)
        {
            // Dict Instanzen
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int> { };
            // All four column maps are replaced on every call, so earlier positions never leak
            // into a new import. Maps whose table is missing from index.xml stay empty, and every
            // reader then skips the fields it cannot look up.
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int> { };

            // Angezeigte index.xml
            string Analyseindex = "index.xml";

            // Alle Dateien im Ordner
            List<string> FileIndex_List = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import,
                                                Analyseindex.ToLower(), System.IO.SearchOption.AllDirectories));

            #region Erkennung Feldnamen über Tags in der index.xml
            if (FileIndex_List.Count > 0)
            {
                // DirectoryInfo is built from the first found file path, so Parent yields the
                // folder holding index.xml. The file is then opened through that folder again.
                DirectoryInfo di = new DirectoryInfo(FileIndex_List.First<string>());
                di = di.Parent;

                if (File.Exists(Path.Combine(di.FullName, Analyseindex)))
                {
                    // Eine XmlDataDocument die die Daten aus der XML-Datei enthält
                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(di.FullName, Analyseindex));

                        #region DEBITOREN
                        // Debitoren
                        foreach (XmlNode item in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL is compared case-insensitively and must equal the file name
                            // exactly. A Table without a URL child throws, and the outer catch
                            // ends all four scans with an error message.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("04_debitor.txt"))
                            {
                                XmlNode variableLength = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    // The position counts only children that carry a Name.
                                    // Children without one hit continue before the counter is
                                    // incremented. For example, children named "Nr.", "Name" and
                                    // "Ort" give Nr 0, Name 1 and Ort 2, with the dots removed.
                                    int zaehler_debitoren = 0;
                                    foreach (XmlNode item2 in variableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // For duplicate names the first position is kept. The
                                        // counter still advances, so later columns keep their true
                                        // positions.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, zaehler_debitoren);
                                        }
                                        zaehler_debitoren++;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A matching table without VariableLength throws on
                                    // ChildNodes, and continue moves on to the next table.
                                    continue;
                                }
                            }
                        }
                        #endregion

                        #region KREDITOREN
                        // Kreditoren
                        foreach (XmlNode item in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("06_kreditor.txt"))
                            {
                                XmlNode variableLength = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int zaehler_kreditoren = 0;
                                    foreach (XmlNode item2 in variableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, zaehler_kreditoren);
                                        }
                                        zaehler_kreditoren++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                        #endregion

                        #region SACHKONTEN
                        // Sachkonten
                        foreach (XmlNode item in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("02_sachkonto.txt"))
                            {
                                XmlNode variableLength = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int zaehler_sachkonten = 0;
                                    foreach (XmlNode item2 in variableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // As in the other tables the dots are dropped, so "Nr." is the
                                            // "Nr" that Sachkontenstamm looks up.
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, zaehler_sachkonten);
                                        }
                                        zaehler_sachkonten++;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                        #endregion

                        #region BUCHUNGEN
                        foreach (XmlNode item in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("03_sachposten.txt"))
                            {
                                XmlNode variableLength = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int zaehler_buchungen = 0;

                                    foreach (XmlNode item2 in variableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item2.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);

                                            // Abweichungen in der xml zu den Daten in den 03_Sachposten.txt
                                            if (datenfeld.Description.Equals("GlobalerDimensionsco"))
                                            {
                                                // These two shortened names from the index are
                                                // mapped to the longer keys that the posting readers
                                                // look up.
                                                datenfeld.Feld = "GlobalerDimensionscode1";
                                                datenfeld.Description = "GlobalerDimensionscode1";
                                            }
                                            else if (datenfeld.Description.Equals("MwStProduktbuchungsg"))
                                            {

                                                datenfeld.Feld = "MwStProduktbuchungsgruppe";
                                                datenfeld.Description = "MwStProduktbuchungsgruppe";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // Merke die Werte in ein Dictionary
                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Description, zaehler_buchungen);
                                        }
                                        zaehler_buchungen++;
                                    }
                                }
                                catch (Exception)
                                {
                                }

                            }
                        }
                        #endregion

                    }
                    catch (Exception ex)
                    {
                        // After this message the method does not stop. The missing-field check
                        // below still runs against whatever was filled before the failure.
                        MessageBox.Show($"{ex.Message}\r\n\r\n" +
                            "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\n" +
                            "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                            "Index.xml",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Reached when the folder of the first found index.xml does not contain an
                    // index.xml under that exact name. Every column map then stays empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                        "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                #region Kontrolle fehlender Felder in den Buchungen
                // Anlegen Sachkonten fehlen Belegdatum, BelegWaehrungskz, Transaktionsnr, Herkunftsart, Herkunftsnr
                // Prüfung, ob etwas fehlt

                bool Belegdatum = true;
                bool Transaktionsnr = true;
                bool Herkunftsart = true;
                bool Herkunftsnr = true;

                string Fehler_index = string.Empty;



                // Each field that the posting readers rely on is tested. Every missing one adds a
                // line to Fehler_index, and any failed flag raises the single warning below.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    Belegdatum = false;
                    Fehler_index += "Buchungen Sachkonten haben kein Feld => Belegdatum\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    Transaktionsnr = false;
                    Fehler_index += "Buchungen Sachkonten haben kein Feld => Transkationsnummer\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    Herkunftsart = false;
                    Fehler_index += "Buchungen Sachkonten haben kein Feld => Herkunftsart\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    Herkunftsnr = false;
                    Fehler_index += "Buchungen Sachkonten haben kein Feld => Herkunftsnr\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    Herkunftsnr = false;
                    Fehler_index += "Buchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    Herkunftsnr = false;
                    Fehler_index += "Buchungen Sachkonten haben kein Feld => GlobalerDimensionscode1\r\n";
                }
                // The message only warns; the import continues. The readers quietly skip whatever
                // depends on a missing column.
                if (!Belegdatum || !Transaktionsnr || !Herkunftsart || !Herkunftsnr)
                {
                    MessageBox.Show($"{Fehler_index}\r\n\r\n" +
                        $"Bitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\n" +
                        $"Die Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.",
                        "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                #endregion
            }
            #endregion

            FileIndex_List.Clear();
        }
        #endregion  

        #region 1. Verdichtungskonten
        /// <summary>
        /// 1. Verdichtungstabelle
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Verdichtungen1(string path, 
                                        Faktoren faktoren, 
                                        Kontenrahmen kontenrahmen_Alt,
                                        ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with German formatting, so "1.234,56" becomes 1234.56.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");

            List<Buchung> buchung_List = new List<Buchung>();

            int zaehler = 0;
            // Reading stops at the first empty line as well as at the end of the file. Lines after
            // a blank line are never considered.
            using (StreamReader sr = new StreamReader(path, encoding))
            {
                string eingelesen = sr.ReadLine();
                while (!string.IsNullOrEmpty(eingelesen))
                {
                    zaehler++;

                    Buchung buchung = new Buchung();

                    #region Line einlesen

                    string[] result;
                    // Each line is parsed on its own with quote handling. A field with unbalanced
                    // quotes makes ReadFields throw, and the line is then split again without
                    // quote handling; the Replace calls below strip the leftover quote characters.
                    try
                    {
                        StringReader sr1 = new StringReader(eingelesen);

                        TextFieldParser tfp1 = new TextFieldParser(sr1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = FieldType.Delimited;
                        tfp1.HasFieldsEnclosedInQuotes = true;
                        result = tfp1.ReadFields();
                        tfp1.Close();

                        sr1.Close();
                        sr1 = null;
                    }
                    catch (Exception)
                    {
                        StringReader sr1 = new StringReader(eingelesen);

                        TextFieldParser tfp1 = new TextFieldParser(sr1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = FieldType.Delimited;
                        tfp1.HasFieldsEnclosedInQuotes = false;
                        result = tfp1.ReadFields();
                        tfp1.Close();

                        sr1.Close();
                        sr1 = null;
                    }
                    
                    #endregion

                    string Pk_Gegenkonto = string.Empty;

                    // Only rows that pass every nested test are collected: origin Debitor or
                    // Kreditor, empty VAT product group, a transaction number, an empty first
                    // dimension code, a counter account type other than Debitor or Kreditor, and a
                    // non-empty ledger account. A missing column anywhere in the chain silently
                    // drops the row.
                    try
                    {
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out int column))
                        {
                            buchung.Herkunftskz = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            // Rows whose origin is not Debitor or Kreditor reach the else branch
                            // below and are skipped.
                            if (buchung.Herkunftskz.ToLower().Equals("debitor") || buchung.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out column))
                                {
                                    buchung.BU_FREIESFELD1 = result[column].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                    if (string.IsNullOrEmpty(buchung.BU_FREIESFELD1))
                                    {
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out column))
                                        {
                                            buchung.AltGegenkonto = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                            // The prefix is prepended first and the number is
                                            // normalised after that, as in the person masters. With
                                            // prefix 1, "010000" becomes "1010000". This is the key
                                            // that Dict_Verdichtung will hold.
                                            if (faktoren.Praefix_Personen_Voranstellen)
                                            {
                                                if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                                {
                                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                                }
                                                else
                                                {
                                                    buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;
                                                }
                                            }

                                            if (Double.TryParse(buchung.AltGegenkonto, out double parsedValue)) buchung.AltGegenkonto = parsedValue.ToString();
                                            buchung.GEGENKONTO = buchung.AltGegenkonto;

                                            // The redirection table of the old account frame
                                            // applies only when KrWechselAktiv is set and
                                            // KrWechselStandard is not. GEGENKONTO is used only
                                            // for ordering in Verdichtungen2, while AltGegenkonto
                                            // keeps the unredirected key.
                                            if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                            {
                                                if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(buchung.GEGENKONTO, out string umleitung))
                                                {
                                                    buchung.GEGENKONTO = umleitung;
                                                }
                                            }

                                            // Belegnummer, gehe nach der Transaktionsnr oder Bsl4
                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out column))
                                            {
                                                // The transaction number groups the rows of one
                                                // business event in Verdichtungen2.
                                                buchung.SortNumber = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out column))
                                                {
                                                    buchung.BU_FREIESFELD2 = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                                    if (string.IsNullOrEmpty(buchung.BU_FREIESFELD2))
                                                    {
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out column))
                                                        {
                                                            Pk_Gegenkonto = result[column].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                            // Rows whose counter account is itself a person
                                                            // account are dropped. A single & evaluates both
                                                            // comparisons but gives the same result as &&.
                                                            if (Pk_Gegenkonto.ToLower() != "debitor" & Pk_Gegenkonto.ToLower() != "kreditor")
                                                            {
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out column))
                                                                {
                                                                    buchung.AltKonto = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                                    // The read-ahead and continue are needed here,
                                                                    // because skipping them would loop forever on the
                                                                    // same line.
                                                                    if (string.IsNullOrEmpty(buchung.AltKonto))
                                                                    {
                                                                        eingelesen = sr.ReadLine();
                                                                        continue;
                                                                    }
                                                                    if (Double.TryParse(buchung.AltKonto, out double parsedValue_altKonto)) buchung.AltKonto = parsedValue_altKonto.ToString();

                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out column))
                                                                    {
                                                                        // Only BETRAG is needed. Verdichtungen2 uses its
                                                                        // absolute value as a tie-breaker when choosing the
                                                                        // representative row.
                                                                        buchung.BETRAG = Convert.ToDouble(result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), ci);
                                                                        buchung_List.Add(buchung);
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
                                // Nächste Zeile
                                eingelesen = sr.ReadLine();
                                continue;
                            }
                        }                      
                    }
                    catch (Exception)
                    {
                        // Nächste Zeile
                        eingelesen = sr.ReadLine();
                        // Any exception, such as a short line or an unparsable amount, silently
                        // skips the line.
                        continue;
                    }

                    // Nächste Zeile
                    eingelesen = sr.ReadLine();
                }
            }

            // The collected rows are turned into the mapping and the skip list. Verdichtungen2
            // then empties the list.
            Verdichtungen2(buchung_List, kontenrahmen_Alt);
        }

        /// <summary>
        /// 2. Verdichtungstabelle
        /// </summary>
        /// <param name="list"></param>
        /// <param name="kontenrahmen_Alt"></param>
        private void Verdichtungen2(List<Buchung> list, Kontenrahmen kontenrahmen_Alt)
        {
            // Füllt die erste Verdichtungstabelle
            Dict_Verdichtung.Clear();
            // Both tables are rebuilt from scratch. Dict_Verdichtung maps a person account (the
            // prefixed AltGegenkonto) to the ledger account (AltKonto) it was posted against.
            // dictSkipkonten gets those ledger accounts with the value 0.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            //Vorsystemkonto, SortierwertNummer

            var grouped = list.GroupBy(b => b.SortNumber);

            // Rows are grouped by transaction number. A group cannot be empty, since GroupBy only
            // creates groups for existing rows.
            foreach (var group in grouped)
            {
                // Da zwei Buchunslzeilen in einem Dto liegen und die zu einem Geschäftsvorfall geführt haben, nur 1 Datensatz hochziehen
                // Was hier BelNr -> ZUSB11 ist, ist in index.xml debitoren falsch gemappt.
                int HASH = group.Count();

                if(HASH == 0) continue;

                // A single-row event maps its person account to its ledger account. AltKonto
                // values starting with 15, 177, 21 or 26 are excluded. The first mapping seen for
                // a person account is kept.
                if (HASH == 1)
                {
                    Buchung item = new Buchung();

                    item = group.First();

                    // Bei einer Zeile, Verdichtungstabelle erzeugen, und ins Saldo einfließen lassen
                    if (!item.AltKonto.StartsWith("15") && !item.AltKonto.StartsWith("177") && !item.AltKonto.StartsWith("21") && !item.AltKonto.StartsWith("26"))
                    {
                        if (!Dict_Verdichtung.ContainsKey(item.AltGegenkonto))
                        {
                            Dict_Verdichtung.Add(item.AltGegenkonto, item.AltKonto);
                        }
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(item.AltKonto))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(item.AltKonto, 0);
                        }
                    }                  
                }
                else
                {
                    List<Buchung> zwischenliste = new List<Buchung>();
                    foreach (Buchung kto in group)
                    {
                        zwischenliste.Add(kto);
                    }
                    try
                    {
                        // For several rows, the one with the highest numeric GEGENKONTO wins, and
                        // ties go to the largest absolute amount. For example, rows 110000/50 and
                        // 110000/-200 pick the -200 row. The ordering runs inside the try because
                        // ToList forces it.
                        zwischenliste = zwischenliste.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO)).ThenByDescending(b => Math.Abs(b.BETRAG)).ToList();
                    }
                    catch (Exception ex)
                    {
                        // A non-numeric counter account makes ToInt64 throw. OK skips this
                        // transaction. Cancel leaves at once, so later groups are never mapped and
                        // the input list is not cleared.
                        switch (MessageBox.Show($"{ex.Message}\r\n\r\n" +
                            $"Es sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?\r\n\r\n" +
                            $"OK = Nächster Datensatz\r\n\r\n" +
                            $"Abbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten",
                        MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                        {
                            case DialogResult.OK:
                                continue;
                            case DialogResult.Cancel:
                                return;
                            default:
                                break;
                        }
                    }
                    Buchung item = new Buchung();

                    item = zwischenliste.First();

                    // Mehrere Zeilen, Mehrzeiler in der Summen-BWA
                    // Verdichtungstabelle erzeugen, und ins Saldo einfließen lassen
                    if (!item.AltKonto.StartsWith("15") && !item.AltKonto.StartsWith("177") && !item.AltKonto.StartsWith("21") && !item.AltKonto.StartsWith("26"))
                    {
                        if (!Dict_Verdichtung.ContainsKey(item.AltGegenkonto))
                        {
                            Dict_Verdichtung.Add(item.AltGegenkonto, item.AltKonto);
                        }
                        // Beyond the exclusions for single rows, multi-row events never put an
                        // account starting with 4 into the skip list. They still add it to the
                        // mapping.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(item.AltKonto) && !item.AltKonto.StartsWith("4"))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(item.AltKonto, 0);
                        }
                    }
                }
            }
            // Empties the caller's list, because this list object was created in Verdichtungen1.
            list.Clear();
        }
        #endregion
        #region 2. Debitoren
        /// <summary>
        /// Einlesen Debitoren
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Debitorenstamm(string path, 
                                        Faktoren faktoren,
                                        Kontenrahmen kontenrahmen_Alt, 
                                        ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Eingelesen von Debitorenstamm
            // PrepareData returns one string array per line, split on semicolons. Quote characters
            // are removed field by field below.
            List<string[]> txt_eingelesen
                = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;

            foreach (string[] item in txt_eingelesen)
            {
                Personenkonto pk = new Personenkonto();
                Saldo saldo = new Saldo();
                zaehler++;

                try
                {
                    #region Instanzen
                    // Every customer gets the fiscal year start as its date and the new client
                    // number.
                    pk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    pk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    #endregion

                    #region Hier die erste / für die Erkennung und die Zusatzinformationen
                    // Konto
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out var column))
                    {
                        pk.AltKonto = item[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            pk.AltKonto = faktoren.Praefix_Debitor + pk.AltKonto;
                        }
                        // Here the prefix is prepended before the numeric normalisation. With
                        // prefix 1, "00123" becomes "100123", and that text is also the key used
                        // for the Dict_Verdichtung lookup below.
                        if (Double.TryParse(pk.AltKonto, out double parsedValue)) pk.AltKonto = parsedValue.ToString();

                        pk.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(pk.AltKonto,
                                                                                        faktoren.KrWechselAktiv);

                        // When the converted account is not numeric, the row is dropped. It is
                        // listed for the user as rejected only without an account frame change;
                        // with an active change it disappears silently.
                        if (!Double.TryParse(pk.KONTO, out double parsedValue2))
                        {
                            if (!faktoren.KrWechselAktiv) 
                            {
                                pk.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Example: with multiplier 10, account 12345 becomes 123450. The range
                            // check below sees the multiplied number.
                            pk.KONTO = Convert.ToString(Convert.ToInt64(pk.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The number must lie inside the customer range of the new frame. Outside
                        // it, OK lists the account and skips it. Any other answer ends the whole
                        // customer import, leaving both lists unsorted.
                        if (Convert.ToInt64(pk.KONTO) < faktoren.Neu_Skr_Von_Debitoren 
                            || Convert.ToInt64(pk.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            DialogResult dialogResult = pk.Error_Multiplizieren("Debitoren");
                            if (dialogResult == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    else continue;
                    #endregion

                    #region KURZBEZ
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out column))
                    {
                        // An empty name is replaced by "automatische Anlage" in both name fields.
                        pk.KURZBEZ = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        pk.BEZEICHNUNG = pk.KURZBEZ;
                        if (string.IsNullOrEmpty(pk.KURZBEZ))
                        {
                            pk.KURZBEZ = "automatische Anlage";
                            pk.BEZEICHNUNG = pk.KURZBEZ;
                        }
                    }
                    #endregion

                    #region BEZEICHNUNG2
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out column))
                    {
                        pk.BEZEICHNUNG2 = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    
                    #region STRASSE
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out column))
                    {
                        pk.STRASSE = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                    }
                    #endregion

                    #region PLZ
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out column))
                    {
                        pk.PLZ = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region ORT
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out column))
                    {
                        pk.ORT = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region LAND
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out column))
                    {
                        // Every "DE" in the value is replaced by "D". LandIsoCode keeps the
                        // unreplaced value, but only when it has exactly two characters. When both
                        // column spellings exist, the second one wins.
                        pk.LAND = (item[column]).Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if ((item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            pk.LandIsoCode = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out column))
                    {
                        pk.LAND = (item[column]).Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if ((item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            pk.LandIsoCode = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }
                    #endregion

                    #region TELEFON1
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out column))
                    {
                        pk.TELEFON1 = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region EMAIL
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out column))
                    {
                        pk.EMAIL = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region USTID / UST-ID-Nr
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out column))
                    {
                        pk.USTID = (item[column]).Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    string verdichtungskonto = string.Empty;
                    // The ledger account found for this customer in Dict_Verdichtung becomes its
                    // collective account. Customers without a matching event get none.
                    if (Dict_Verdichtung.ContainsKey(pk.AltKonto)) verdichtungskonto = Dict_Verdichtung[pk.AltKonto];

                    #region Verdichtungskonto
                    pk.VERDICHTKONTO = verdichtungskonto;
                    if (!string.IsNullOrEmpty(pk.VERDICHTKONTO))
                    {
                        // The collective account is converted through the ledger account rules and
                        // then widened by VerdichtungskontoErweitern. A non-numeric result throws
                        // and ends up in ErrorResult.
                        pk.VERDICHTKONTO = (kontenrahmen_Alt.Konverter_Konto_Sachkonten(pk.VERDICHTKONTO,
                                                        faktoren.KrWechselAktiv));
                        pk.VerdichtungskontoErweitern(Convert.ToInt64(pk.VERDICHTKONTO), faktoren);
                    }

                    #endregion

                    pk.TypKonto = "D";
                    // The master record is added before its balance is processed. A duplicate
                    // account number therefore gives two master records but only one merged
                    // balance.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(pk);

                    #region Bewegungen einfließen lassen
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out column))
                    {
                        saldo.AltKonto = pk.AltKonto;
                        saldo.KONTO = pk.KONTO;
                        saldo.BEZEICHNUNG = pk.KURZBEZ;
                        // BewegungMW is parsed with the current culture, unlike the postings, and
                        // rounded to 2 decimals. For example, -150.456 becomes -150.46.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(item[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);

                        // A negative movement is stored as a positive credit, and anything else as
                        // a debit. -150.46 gives JvkZHaben 150.46, and EndSaldo below becomes
                        // -150.46.
                        if (saldo.JahrBewegung < 0) saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        else saldo.JvkzSoll = saldo.JahrBewegung;

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;
                        // The first balance for an account number is listed and recorded. A repeat
                        // adds into the dictionary and into the listed balance, field by field. If
                        // the number was first recorded by another reader, Find returns null and
                        // only the dictionary total changes.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double ErsterSaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = ErsterSaldo + saldo.EndSaldo;

                            Saldo AddetTo = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                            if (AddetTo != null)
                            {
                                AddetTo.EbSoll += saldo.EbSoll;
                                AddetTo.EbHaben += saldo.EbHaben;
                                AddetTo.EbSaldo += saldo.EbSaldo;
                                AddetTo.JvkzSoll += saldo.JvkzSoll;
                                AddetTo.JvkZHaben += saldo.JvkZHaben;
                                AddetTo.EndSaldo += saldo.EndSaldo;
                                AddetTo.Soll01 += saldo.Soll01;
                                AddetTo.Soll02 += saldo.Soll02;
                                AddetTo.Soll03 += saldo.Soll03;
                                AddetTo.Soll04 += saldo.Soll04;
                                AddetTo.Soll05 += saldo.Soll05;
                                AddetTo.Soll06 += saldo.Soll06;
                                AddetTo.Soll07 += saldo.Soll07;
                                AddetTo.Soll08 += saldo.Soll08;
                                AddetTo.Soll09 += saldo.Soll09;
                                AddetTo.Soll10 += saldo.Soll10;
                                AddetTo.Soll11 += saldo.Soll11;
                                AddetTo.Soll12 += saldo.Soll12;
                                AddetTo.Soll13 += saldo.Soll13;
                                AddetTo.Soll14 += saldo.Soll14;
                                AddetTo.Haben01 += saldo.Haben01;
                                AddetTo.Haben02 += saldo.Haben02;
                                AddetTo.Haben03 += saldo.Haben03;
                                AddetTo.Haben04 += saldo.Haben04;
                                AddetTo.Haben05 += saldo.Haben05;
                                AddetTo.Haben06 += saldo.Haben06;
                                AddetTo.Haben07 += saldo.Haben07;
                                AddetTo.Haben08 += saldo.Haben08;
                                AddetTo.Haben09 += saldo.Haben09;
                                AddetTo.Haben10 += saldo.Haben10;
                                AddetTo.Haben11 += saldo.Haben11;
                                AddetTo.Haben12 += saldo.Haben12;
                                AddetTo.Haben13 += saldo.Haben13;
                                AddetTo.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Debitoren -  Fehler in Zeile 

                    if ($"{pk.ErrorResult(ex, zaehler)}".Equals("OK"))
                    {
                        // ErrorResult decides per failing line. "OK" skips the line, and any other
                        // answer ends the customer import unsorted.
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
                       
            txt_eingelesen.Clear();

            // This sort runs outside a try. A non-numeric KONTO would throw out of the method, but
            // every listed balance has passed the numeric check above.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren
            .OrderBy(k => Convert.ToInt64(k.KONTO))
            .ToList();

            try
            {
                // Sorting by the numeric account number. A failure keeps the unsorted list.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren
                .OrderBy(k => Convert.ToInt64(k.KONTO))
                .ToList();
            }
            catch (Exception)
            {
                // OPOS Array ist leer. Vermerk Salden
            }
            #endregion
        }
        #endregion
        #region 3. Kreditoren
        /// <summary>
        /// Einlesen Kreditoren
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Kreditorenstamm(string path, 
            Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, 
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> txt_eingelesen
                = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;

            foreach (string[] item in txt_eingelesen)
            {
                Personenkonto pk = new Personenkonto();
                Saldo saldo = new Saldo();
                zaehler++;

                try
                {
                    #region Instanzen
                    pk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    pk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    #endregion

                    #region Hier die erste / für die Erkennung und die Zusatzinformationen
                    // Konto
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out var column))
                    {
                        // The supplier reader mirrors Debitorenstamm: same column names, same
                        // prefix order and conversion, but with Praefix_Kreditor and the supplier
                        // range.
                        pk.AltKonto = item[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            pk.AltKonto = faktoren.Praefix_Kreditor + pk.AltKonto;
                        }
                        if (Double.TryParse(pk.AltKonto, out double parsedValue)) pk.AltKonto = parsedValue.ToString();

                        pk.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(pk.AltKonto,
                                                        faktoren.KrWechselAktiv);

                        // A non-numeric converted account is dropped. It is listed as rejected
                        // only when no account frame change is active.
                        if (!Double.TryParse(pk.KONTO, out double parsedValue2))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                pk.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            pk.KONTO = Convert.ToString(Convert.ToInt64(pk.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Outside the supplier range of the new frame, OK lists and skips the
                        // account, and any other answer ends the supplier import.
                        if (Convert.ToInt64(pk.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(pk.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            DialogResult dialogResult = pk.Error_Multiplizieren("Kreditoren");
                            if (dialogResult == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    else continue;
                    #endregion

                    #region KURZBEZ
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out column))
                    {
                        pk.KURZBEZ = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        pk.BEZEICHNUNG = pk.KURZBEZ;
                        if (string.IsNullOrEmpty(pk.KURZBEZ))
                        {
                            // An empty supplier name also becomes "automatische Anlage".
                            pk.KURZBEZ = "automatische Anlage";
                            pk.BEZEICHNUNG = pk.KURZBEZ;
                        }


                    }
                    #endregion

                    #region BEZEICHNUNG2
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out column))
                    {
                        pk.BEZEICHNUNG2 = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion


                    #region STRASSE
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out column))
                    {
                        pk.STRASSE = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region PLZ
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out column))
                    {
                        pk.PLZ = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region ORT
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out column))
                    {
                        pk.ORT = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region LAND
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out column))
                    {
                        // "DE" is shortened to "D". LandIsoCode is set only for a two-character
                        // value.
                        pk.LAND = item[Convert.ToInt32(column)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            pk.LandIsoCode = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out column))
                    {
                        pk.LAND = item[Convert.ToInt32(column)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            pk.LandIsoCode = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }
                    #endregion

                    #region TELEFON1
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out column))
                    {
                        pk.TELEFON1 = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region EMAIL
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out column))
                    {
                        pk.EMAIL = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region USTID / UST-ID-Nr
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out column))
                    {
                        pk.USTID = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    string verdichtungskonto = string.Empty;
                    // Suppliers get their collective account from the same Dict_Verdichtung that
                    // Verdichtungen1 filled.
                    if (Dict_Verdichtung.ContainsKey(pk.AltKonto)) verdichtungskonto = Dict_Verdichtung[pk.AltKonto];

                    #region Verdichtungskonto
                    pk.VERDICHTKONTO = verdichtungskonto;
                    if (!string.IsNullOrEmpty(pk.VERDICHTKONTO))
                    {
                        pk.VERDICHTKONTO = (kontenrahmen_Alt.Konverter_Konto_Sachkonten(pk.VERDICHTKONTO,
                                                        faktoren.KrWechselAktiv));
                        pk.VerdichtungskontoErweitern(Convert.ToInt64(pk.VERDICHTKONTO), faktoren);
                    }

                    #endregion

                    pk.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(pk);

                    #region Bewegungen einfließen lassen
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out column))
                    {
                        saldo.AltKonto = pk.AltKonto;
                        saldo.KONTO = pk.KONTO;
                        saldo.BEZEICHNUNG = pk.KURZBEZ;
                        // The supplier movement is negated before use. A file value of 200.00
                        // becomes -200, which lands in JvkZHaben as 200 and gives EndSaldo -200.
                        saldo.JahrBewegung = Math.Round((Convert.ToDouble(item[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd())) * -1, 2);

                        if (saldo.JahrBewegung < 0) saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        else saldo.JvkzSoll = saldo.JahrBewegung;

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;
                        // Merging follows the customer reader: a new account is listed, and a
                        // repeat adds into the dictionary and into the existing supplier balance.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double ErsterSaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = ErsterSaldo + saldo.EndSaldo;

                            Saldo AddetTo = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                            if (AddetTo != null)
                            {
                                AddetTo.EbSoll += saldo.EbSoll;
                                AddetTo.EbHaben += saldo.EbHaben;
                                AddetTo.EbSaldo += saldo.EbSaldo;
                                AddetTo.JvkzSoll += saldo.JvkzSoll;
                                AddetTo.JvkZHaben += saldo.JvkZHaben;
                                AddetTo.EndSaldo += saldo.EndSaldo; AddetTo.Soll01 += saldo.Soll01;
                                AddetTo.Soll02 += saldo.Soll02;
                                AddetTo.Soll03 += saldo.Soll03;
                                AddetTo.Soll04 += saldo.Soll04;
                                AddetTo.Soll05 += saldo.Soll05;
                                AddetTo.Soll06 += saldo.Soll06;
                                AddetTo.Soll07 += saldo.Soll07;
                                AddetTo.Soll08 += saldo.Soll08;
                                AddetTo.Soll09 += saldo.Soll09;
                                AddetTo.Soll10 += saldo.Soll10;
                                AddetTo.Soll11 += saldo.Soll11;
                                AddetTo.Soll12 += saldo.Soll12;
                                AddetTo.Soll13 += saldo.Soll13;
                                AddetTo.Soll14 += saldo.Soll14;
                                AddetTo.Haben01 += saldo.Haben01;
                                AddetTo.Haben02 += saldo.Haben02;
                                AddetTo.Haben03 += saldo.Haben03;
                                AddetTo.Haben04 += saldo.Haben04;
                                AddetTo.Haben05 += saldo.Haben05;
                                AddetTo.Haben06 += saldo.Haben06;
                                AddetTo.Haben07 += saldo.Haben07;
                                AddetTo.Haben08 += saldo.Haben08;
                                AddetTo.Haben09 += saldo.Haben09;
                                AddetTo.Haben10 += saldo.Haben10;
                                AddetTo.Haben11 += saldo.Haben11;
                                AddetTo.Haben12 += saldo.Haben12;
                                AddetTo.Haben13 += saldo.Haben13;
                                AddetTo.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {

                    // Kreditoren -  Fehler in Zeile 

                    if ($"{pk.ErrorResult(ex, zaehler)}".Equals("OK"))
                    {
                        // "OK" from ErrorResult skips the line, and any other answer ends the
                        // supplier import.
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
                        
            // Balances are sorted by numeric account outside a try. Only numeric accounts reach
            // this list.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren
                .OrderBy(k => Convert.ToInt64(k.KONTO))
                .ToList();

            txt_eingelesen.Clear();

            try
            {
                // The master list is sorted in a try. A failure keeps the original order.
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren
                .OrderBy(k => Convert.ToInt64(k.KONTO))
                .ToList();
            }
            catch (Exception)
            {
                // OPOS Array ist leer. Vermerk Salden
            }
            #endregion
        }
        #endregion
        #region 4. Sachkonten
        /// <summary>
        /// Einlesen Sachkonten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Sachkontenstamm(string path, 
                                        Faktoren faktoren, 
                                        Kontenrahmen kontenrahmen_Alt, 
                                        ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Stammdatei lesen
            // Collects one Sachkonto per accepted line. The records are reduced to one per
            // converted account number after the loop.
            List<Sachkonto> LOP_EineZeile = new List<Sachkonto>();

            #region Eingelesen von Sachkontenstamm
            // Bereits erfasste Konten von obenstehend (Personenkonten) mit dem StringCompair auf den Rückstand vom Debitoren / Kreditorenbestand für die Verbindlichkeiten
            List<string[]> txt_eingelesen
                = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;

            foreach (string[] item in txt_eingelesen)
            {
                zaehler++;

                Sachkonto sk = new Sachkonto();
                Unterkonto uk = new Unterkonto();
                Saldo saldo = new Saldo();

                try
                {
                    #region Summen müssen rausgefiltered werden
                    // Summary and heading lines are dropped by fixed columns. Column 1 with
                    // "summe"; column 2 with "summe" or "ueberschrift"; column 3 with
                    // "überschrift", with the umlaut. A line with fewer than two fields throws and
                    // goes to ErrorResult.
                    if ((item[1].Replace("\"", "")).ToLower().Contains("summe")) continue;

                    if (item.Length > 2)
                    {
                        if ((item[2].Replace("\"", "")).ToLower().Contains("summe")) continue;
                        if ((item[2].Replace("\"", "")).ToLower().Contains("ueberschrift")) continue;
                        if ((item[2].Replace("\"", "")).ToLower().Contains("bis-summe")) continue;
                        if ((item[2].Replace("\"", "")).ToLower().Contains("von-summe")) continue;
                    }
                    if (item.Length > 3)
                    {
                        if ((item[3].Replace("\"", "")).ToLower().Contains("überschrift")) continue;
                    }
                    #endregion

                    #region Instanzen
                    sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    #endregion

                    #region Hier die erste / für die Erkennung und die Zusatzinformationen
                    // Only a column named "Nr" ("Nr." in index.xml) is used. Without it every line is skipped.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out var column))
                    {
                        sk.AltKonto = item[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (Double.TryParse(sk.AltKonto, out double parsedValue)) sk.AltKonto = parsedValue.ToString();

                        // Konto aus den Einstellungen ermitteln
                        sk.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk.AltKonto,
                                                            faktoren.KrWechselAktiv);

                        // A non-numeric converted account is rejected and listed, or, with an
                        // active frame change, dropped silently.
                        if (!Double.TryParse(sk.KONTO, out double parsedValue2))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sk.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // An account converted to "0" is left out entirely.
                        if (sk.KONTO == "0") continue;
                    }
                    else continue;
                    #endregion

                    #region KURZBEZ
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out column))
                    {
                        sk.KURZBEZ = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        sk.BEZEICHNUNG = item[Convert.ToInt32(column)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Erkennung Unterkonten
                    // A converted number with a dot is split into account and subaccount.
                    // "1200.01" gives KONTO "1200" and passes "01" with the name to
                    // UnterkontoSachkontoErmitteln. The master's own names are then cleared.
                    string[] KontenHasehen = sk.KONTO.Split('.');
                    if (KontenHasehen.Length > 1)
                    {
                        sk.KONTO = KontenHasehen[0];
                        uk.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                            faktoren.Wj_Beginn, KontenHasehen[1],
                            sk.BEZEICHNUNG,
                            KontenHasehen[0]);
                        sk.KURZBEZ = "";
                        sk.BEZEICHNUNG = "";
                    }
                    #endregion

                    #region Pruefe: SK-Nummer einstellig => mit einer "0" voranstellen und vierstellig machen

                    // Only a numeric KONTO is widened by Sachkonto_Nummern_Erweitern. Anything
                    // else is rejected as above.
                    if (double.TryParse(sk.KONTO, out double parsedValue3))
                    {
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

                    // This one account number gets KONTENART "0" and SATZART "KA".
                    if (sk.KONTO == "9007")
                    {
                        sk.KONTENART = "0";
                        sk.SATZART = "KA";
                    }
                    #endregion

                    // The master record is kept even when its balance is skipped further down.
                    LOP_EineZeile.Add(sk);

                    // A subaccount is listed only when the Unterkonto reports SATZARTUKTO "UK";
                    // lines without a dot leave it unset.
                    if (uk.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                    }

                    #region Bewegungen einfließen lassen
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out column))
                    {
                        saldo.AltKonto = sk.AltKonto;
                        bool TrueFalse = false;

                        // Numeric old numbers are checked in their Int64 form, so "01500" is
                        // checked as "1500". Accounts reported by SkipKonto_Check keep their
                        // master record but contribute no balance.
                        if (Double.TryParse(saldo.AltKonto, out double parsedValue))
                        {
                            TrueFalse = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        }
                        else
                        {
                            TrueFalse = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (TrueFalse)
                        {
                            continue;
                        }

                        saldo.KONTO = sk.KONTO;
                        saldo.BEZEICHNUNG = sk.KURZBEZ;
                        // The movement is parsed with the current culture and rounded to 2
                        // decimals. A negative value is a credit and a positive one a debit,
                        // without the sign flip used for suppliers.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(item[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);

                        if (saldo.JahrBewegung < 0) saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        else saldo.JvkzSoll = saldo.JahrBewegung;

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // Merging follows the person readers. A repeated account number adds into
                        // the dictionary and into the listed ledger balance.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double ErsterSaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = ErsterSaldo + saldo.EndSaldo;

                            Saldo AddetTo = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                            if (AddetTo != null)
                            {
                                AddetTo.EbSoll += saldo.EbSoll;
                                AddetTo.EbHaben += saldo.EbHaben;
                                AddetTo.EbSaldo += saldo.EbSaldo;
                                AddetTo.JvkzSoll += saldo.JvkzSoll;
                                AddetTo.JvkZHaben += saldo.JvkZHaben;
                                AddetTo.EndSaldo += saldo.EndSaldo;
                                AddetTo.Soll01 += saldo.Soll01;
                                AddetTo.Soll02 += saldo.Soll02;
                                AddetTo.Soll03 += saldo.Soll03;
                                AddetTo.Soll04 += saldo.Soll04;
                                AddetTo.Soll05 += saldo.Soll05;
                                AddetTo.Soll06 += saldo.Soll06;
                                AddetTo.Soll07 += saldo.Soll07;
                                AddetTo.Soll08 += saldo.Soll08;
                                AddetTo.Soll09 += saldo.Soll09;
                                AddetTo.Soll10 += saldo.Soll10;
                                AddetTo.Soll11 += saldo.Soll11;
                                AddetTo.Soll12 += saldo.Soll12;
                                AddetTo.Soll13 += saldo.Soll13;
                                AddetTo.Soll14 += saldo.Soll14;
                                AddetTo.Haben01 += saldo.Haben01;
                                AddetTo.Haben02 += saldo.Haben02;
                                AddetTo.Haben03 += saldo.Haben03;
                                AddetTo.Haben04 += saldo.Haben04;
                                AddetTo.Haben05 += saldo.Haben05;
                                AddetTo.Haben06 += saldo.Haben06;
                                AddetTo.Haben07 += saldo.Haben07;
                                AddetTo.Haben08 += saldo.Haben08;
                                AddetTo.Haben09 += saldo.Haben09;
                                AddetTo.Haben10 += saldo.Haben10;
                                AddetTo.Haben11 += saldo.Haben11;
                                AddetTo.Haben12 += saldo.Haben12;
                                AddetTo.Haben13 += saldo.Haben13;
                                AddetTo.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Sachkonten -  Fehler in Zeile 

                    if ($"{sk.ErrorResult(ex, zaehler)}".Equals("OK"))
                    {
                        // "OK" from ErrorResult skips the line, and any other answer ends the
                        // ledger import before deduplication and sorting.
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }                
            }

            // Several lines that convert to the same account collapse into one master, the first
            // one read. Two lines mapping to 1200 keep the first name.
            var grouped = LOP_EineZeile.GroupBy(k => k.KONTO);

            foreach (var group in grouped)
            {
                Sachkonto sk = new Sachkonto();
                sk = group.First();

                thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
            }

            LOP_EineZeile.Clear();
            txt_eingelesen.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO))
                .ToList();
            // Subaccounts are ordered by main account and then numerically by subaccount number.
            // Both must be numeric, or the sort throws out of the method.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO))
                .ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR))
                .ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO))
                .ToList();
            #endregion
        }
        #endregion
        #region 5. Buchungen

        /// <summary>
        /// Reads the posting file into single postings and hands them to Buchungen_Einzeln_BSL4.
        /// Lines are dropped for asset counter accounts, unparsable dates or an empty ledger
        /// account. Postings on accounts that SkipKonto_Check reports are moved to the person
        /// account from their origin. A rejected account goes to the hint list. If ErrorResult ends
        /// the loop, no posting is handed over.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, 
                        Faktoren faktoren, 
                        Kontenrahmen kontenrahmen_Alt, 
                        ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Stammdatei lesen
            List<Buchung> LOP_EineZeile = new List<Buchung>();

            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");

            int zaehler = 0;
            using (StreamReader sr = new StreamReader(path, encoding))
            {
                // As in Verdichtungen1, the first empty line ends reading, and every skip must
                // read the next line before continue.
                string eingelesen = sr.ReadLine();
                while (!string.IsNullOrEmpty(eingelesen))
                {
                    zaehler++;

                    Buchung buchung = new Buchung();
                    Unterkonto uk = new Unterkonto();

                    #region Line einlesen
                    string[] result;
                    string PK = string.Empty;
                    // The same two-step parse as in Verdichtungen1: quoted first, then plain
                    // semicolon splitting for lines with broken quotes.
                    try
                    {
                        StringReader sr1 = new StringReader(eingelesen);

                        TextFieldParser tfp1 = new TextFieldParser(sr1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = FieldType.Delimited;
                        tfp1.HasFieldsEnclosedInQuotes = true;
                        result = tfp1.ReadFields();
                        tfp1.Close();

                        sr1.Close();
                        sr1 = null;
                    }
                    catch (Exception)
                    {
                        StringReader sr1 = new StringReader(eingelesen);

                        TextFieldParser tfp1 = new TextFieldParser(sr1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = FieldType.Delimited;
                        tfp1.HasFieldsEnclosedInQuotes = false;
                        result = tfp1.ReadFields();
                        tfp1.Close();

                        sr1.Close();
                        sr1 = null;
                    }
                    
                    #endregion

                    try
                    {
                        #region Instanzen
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion

                        #region Hier die erste / für die Erkennung und die Zusatzinformationen

                        #region Gegenkontoart (Feld_Ausschluss = "Anlage")
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out var column))
                        {
                            // BU_FREIESFELD13 keeps the counter account type. It drives the asset
                            // filter here and the counter account prefix further down.
                            buchung.BU_FREIESFELD13 = result[column].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Postings against an asset counter account are dropped.
                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                eingelesen = sr.ReadLine();
                                continue;
                            }
                        }
                        #endregion

                        #region Buchungsdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out column))
                        {
                            // Hier auf das Wirtschaftsjahr prüfen, um die Datensätze einzugrenzen
                            buchung.BUCHUNGSDATUMTAG = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Called with the raw text before it is reformatted. A value that
                            // DateTime cannot parse drops the line.
                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren);

                            //12.10.2015 0:00:00
                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime ParserDate))
                            {
                                // The date is rebuilt as dd.MM.yyyy with two-digit day and month.
                                // "5.3.2016 0:00:00" gives "5." and then "05.", "3." and then
                                // "03.", and "2016", so the result is "05.03.2016".
                                string D = System.Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                if (D.Length == 2) D = "0" + D;

                                string M = System.Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (M.Length == 2) M = "0" + M;

                                string J = System.Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BUCHUNGSDATUMTAG = D + M + J;

                                // WjMonat counts months from the fiscal year start. The calendar
                                // month and year are kept separately, parsed back from the rebuilt
                                // text with the current culture.
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                eingelesen = sr.ReadLine();
                                continue;
                            }                         
                        }
                        #endregion

                        #region PKBu-Kto und PkBuKennzeichen
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out column))
                        {
                            buchung.Herkunftskz = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out column))
                        {
                            // PK is set only for postings whose origin is Debitor or Kreditor. It
                            // carries the origin number with the matching prefix, for example "1"
                            // + "10000" = "110000" for a customer with prefix 1.
                            if (buchung.Herkunftskz.ToLower().Equals("debitor") || buchung.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                PK = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        PK = faktoren.Praefix_Debitor + PK;
                                    }
                                    else
                                    {
                                        PK = faktoren.Praefix_Kreditor + PK;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Transaktionsnr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out column))
                        {
                            // The transaction number is extended with the posting date before the
                            // line is added.
                            buchung.SortNumber = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Belegart
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out column))
                        {
                            buchung.BU_FREIESFELD12 = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Sachkontonr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out column))
                        {
                            // The ledger account is required. A missing column or an empty value
                            // drops the line.
                            buchung.AltKonto = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                eingelesen = sr.ReadLine();
                                continue;
                            }
                            if (Double.TryParse(buchung.AltKonto, out double parsedValue)) buchung.AltKonto = parsedValue.ToString();

                            bool TrueFalse = false;

                            // Numeric accounts are checked in their Int64 form. The skip list
                            // holds the ledger accounts that Verdichtungen2 recorded.
                            if (Double.TryParse(buchung.AltKonto, out double parsedValue1))
                            {
                                TrueFalse = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                TrueFalse = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            // Wechselkonto im Sachkonto?
                            if (TrueFalse)
                            {
                                // Wenn der Pfad nicht = 0, dann das Wechselkonto mit der Personenkontonummer auftauschen
                                if (!string.IsNullOrEmpty(PK))
                                {
                                    // A posting on such an account is moved to the person account
                                    // from its origin, then converted through Ermitteln_Konto. A
                                    // rejected result is listed and the line dropped.
                                    buchung.AltKonto = PK;

                                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();

                                    if (buchung.Abgelehnt)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                        eingelesen = sr.ReadLine();
                                        continue;
                                    }
                                }
                                else
                                {
                                    // Such a posting without a person origin is dropped.
                                    eingelesen = sr.ReadLine();
                                    continue;
                                }                               
                            }
                            else
                            {
                                // Regular ledger postings are converted directly. Ermitteln_Konto
                                // sets Abgelehnt when the account cannot be used, and the posting
                                // then goes to the hint list.
                                buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    eingelesen = sr.ReadLine();
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            eingelesen = sr.ReadLine();
                            continue;
                        }
                        #endregion
                        #region Belegdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out column))
                        {
                            buchung.BELEGDATUM = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // An unparsable document date drops the line. A valid one is
                            // reformatted to dd.MM.yyyy as with the posting date, then handed to
                            // BelegdatumsPruefung_ohne_BuchungsdatumTag.
                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime TryDateTime)) 
                            { 
                                eingelesen = sr.ReadLine();
                                continue; 
                            }                            

                            string D = System.Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                            if (D.Length == 2) D = "0" + D;

                            string M = System.Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                            if (M.Length == 2) M = "0" + M;

                            string J = System.Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();

                            buchung.BELEGDATUM = D + M + J;

                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }
                        #endregion

                        #region Belegnr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out column))
                        {
                            // Semicolons in text fields become "-" so they cannot split the output
                            // later.
                            buchung.BELEGNR = result[column].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        //BelegNummer-ExterneBelegNummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out column))
                        {
                            buchung.BELEGNR2 = result[column].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        buchung.BELEGNR2 = buchung.SortNumber;
                        #endregion

                        #region Buchungsbeschreibung
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out column))
                        {
                            buchung.BUCHUNGSTEXT = result[column].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Sonderprozesse DIVERSE
                        // Gegenkontoart
                        // 1 0 = Diverse
                        // 2 1 = Debitoren
                        // 4 2 = Kreditoren
                        #endregion

                        #region Gegenkontonr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out column))
                        {
                            // "DIVERSE" is replaced by "0". An empty counter account also becomes
                            // "0", and for Debitor or Kreditor origins it is then replaced by PK.
                            buchung.AltGegenkonto = result[column].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Austausch Sachkonto, wenn sich beide nicht unterscheiden
                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                buchung.AltGegenkonto = "0";
                                if (buchung.AltGegenkonto == "0")
                                {
                                    if (buchung.Herkunftskz.ToLower().Equals("debitor") || buchung.Herkunftskz.ToLower().Equals("kreditor"))
                                    {
                                        if (!string.IsNullOrEmpty(PK))
                                        {
                                            buchung.AltGegenkonto = PK;
                                        }
                                    }
                                }
                            }

                            // The prefix follows the counter account type in BU_FREIESFELD13, not
                            // the origin. Normalisation happens afterwards, so "1" + "010000"
                            // becomes "1010000".
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (buchung.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                }
                                else if (buchung.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;
                                }
                            }

                            if (Double.TryParse(buchung.AltGegenkonto, out double parsedValue)) buchung.AltGegenkonto = parsedValue.ToString();

                            // A rejected counter account is copied into AltKonto and KONTO before
                            // listing. That way the hint shows the failing counter account.
                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk).ToString();
                            if (buchung.Abgelehnt)
                            {
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                eingelesen = sr.ReadLine();
                                continue;
                            }
                        }

                        // A converted counter account of "1" is replaced by "1500".
                        if (buchung.GEGENKONTO.Equals("1")) buchung.GEGENKONTO = "1500";
                        #endregion

                        #region Systembuchung
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out column))
                        {
                            buchung.BU_FREIESFELD11 = result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Sollbetrag/Habenbetrag
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out column))
                        {
                            // Debit and credit amounts use German formatting. A single Betrag
                            // column takes precedence; without it the amount is debit minus
                            // credit, rounded. For example, "1.234,50" and "0,00" give 1234.5.
                            buchung.BetragSoll = Convert.ToDouble(result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), ci);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out column))
                        {
                            buchung.BetragHaben = Convert.ToDouble(result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), ci);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out column))
                        {
                            buchung.BETRAG = Convert.ToDouble(result[column].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), ci);
                        }
                        else
                        {
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        }

                        // BUCHUNGSSL becomes "7" when either side equals one of the three
                        // carry-forward accounts of the new frame (Neu_Skr_Sv_Sach,
                        // Neu_Skr_Sv_Deb, Neu_Skr_Sv_Kred), and the amount is copied to
                        // BetragSaldovortrag. Otherwise it is "4". Both accounts must be numeric
                        // here, or ErrorResult is asked.
                        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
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
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BUCHUNGSSL = "4";
                        }
                        #endregion
                        #endregion

                        // SortNumber -> Internebelegnummer mit dem Buchungsdatum verbinden
                        buchung.SortNumber = buchung.SortNumber + "_" + buchung.BUCHUNGSDATUMTAG;

                        #region Erzeugte Buchungszeilen an die Buchungsliste anhängen
                        // Transaction 4711 on 12.10.2015 becomes "4711_12.10.2015", so equal
                        // transaction numbers on different dates stay apart.
                        LOP_EineZeile.Add(buchung);

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // Buchungen -  Fehler in Zeile 

                        if ($"{buchung.ErrorResult(ex, zaehler)}".Equals("OK"))
                        {
                            eingelesen = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            // Any answer other than "OK" leaves without handing over the list, so
                            // no posting from this file reaches Buchungen_Einzeln_BSL4.
                            return;
                        }
                    }
                    
                    // Nächste Zeile
                    eingelesen = sr.ReadLine();
                }
            }

            // Only postings that passed every step are handed over, in file order.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(LOP_EineZeile, faktoren);
            #endregion
        }
        #endregion
        #endregion
    }
}
