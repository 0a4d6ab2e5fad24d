/*
 * Recognises an auditor export by its file names, builds the client master record from index.xml
 * and kontostammdaten.csv, and imports accounts and bookings into the lists of a
 * ThirdPartyProvidersImport. CanConvert and SetControls decide whether this provider applies.
 * MandantenstammAusWirtschaftsjahr then fills one Mandantenstamm with name, place, fiscal year,
 * key ledger accounts and personal-account lengths. DatenEinlesen runs the import in a fixed
 * order: DatenfelderErmitteln first rebuilds the two column-name dictionaries from index.xml, and
 * Konten and Verrechnungskonto_Buchungen then use them to find each field's position in a split
 * CSV row. Every imported booking gets either the clearing account or a balance-carryforward
 * account as its counter account.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider mostly with fixed answers about which import parts are
    /// offered. Only Automatically, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and encoding
    /// hold state that callers can change.
    /// </summary>
    internal class TimeLine : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed processing mode. It matches Verrechnungskonto_Buchungen, which posts every booking
        /// that is not a balance carryforward against faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "Verrechnungskonto";
            }
        }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
       
        /// <summary>
        /// Bookings, debtors, general ledger, creditors and ledger accounts are offered and
        /// preselected. Fixed assets, open-item lists and balance lists are neither offered nor
        /// preselected.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }

        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }

        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }

        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client checkbox reports disabled but checked, so it stays selected and cannot be
        /// cleared through these properties.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }

        public bool chk_Mandant_Checked { get { return true; } }
        
        public bool chk_OpListen_Enabled { get { return false; } }

        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }

        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }

        public bool chk_SaldenListen_Checked { get { return false; } }

        /// <summary>
        /// Documents, free fields and cost accounting are switched off; controlling and tax-key
        /// handling are reported as not managed.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }

        /// <summary>
        /// Always true, so the standard account skip list is in use; Verrechnungskonto_Buchungen
        /// consults it through kontenrahmen_Alt.SkipKonto_Check.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// Prefix handling is disabled. Both prefix values are 0, so debtor and creditor numbers
        /// receive no prefix.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Windows-1252 code page by default. It is used to read kontostammdaten.csv during client
        /// detection and is passed to Faktoren.PrepareData for both import files, so changing it
        /// affects all three reads.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// The class does not override ToString, so this is the full type name. Callers take the
        /// part after the last dot, here "TimeLine", as the provider name stored on the client.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// Only the file name of each path is compared, after lower-casing, so the folder layout
        /// and the letter case do not matter. Extra files in the list are ignored.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The three files that mark this export; all names are lower case because the
            // comparison lower-cases the file name.
            string konten = "kontostammdaten.csv";
            string buchungen = "buchungsbelege_kontierungen.csv";
            string index = "index.xml";
            bool kontenvCheck = false;
            bool buchungenCheck = false;
            bool indexCheck = false;
            foreach (string compareDatei in FremdanbieterInfos)
            {
                FileInfo fiDatei = new FileInfo(compareDatei);

                if (fiDatei.Name.ToLower().Equals(buchungen))
                {
                    buchungenCheck = true;
                }
                if (fiDatei.Name.ToLower().Equals(konten))
                {
                    kontenvCheck = true;
                }
                if (fiDatei.Name.ToLower().Equals(index))
                {
                    indexCheck = true;
                }
            }
            // All three flags must be set. An empty list or a list missing any one of the files
            // yields false.
            return (buchungenCheck & kontenvCheck & indexCheck);
        }

        #region Timeline

        /// <summary>
        /// The single provider name this class answers to in SetControls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "Timeline" };
        }
        /// <summary>
        /// Exact, case-sensitive comparison of ProviderName against each entry of EmbeddedProvider;
        /// the first match returns true, and no match returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            var _FremdanbieterProvider = EmbeddedProvider();
            foreach (var provider in _FremdanbieterProvider)
            {
                if (provider == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Builds the client record for one export folder and returns a list with at most one
        /// Mandantenstamm. In manual mode a failed check returns either a record with an empty
        /// client number or an empty list. When several index.xml files are found, a record with
        /// Result false is returned. With no index.xml the list is empty. Otherwise the record is
        /// filled in four steps: name and place from DataSupplier, the fiscal year from the first
        /// table period, key ledger accounts and personal-account lengths from kontostammdaten.csv,
        /// and finally dtb_mandant2.csv if present.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> liste_Mandant = new List<Mandantenstamm>();
            FileInfo fi;
            Mandantenstamm mandant = new Mandantenstamm();
            // "manuell" lets FremdanbieterCheckManuell decide and set mandant.Result. Every other
            // detection mode treats the folder as already recognised.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            };
            // On a failed manual check, only an "OK" from ErrorResult returns a record with an
            // empty client number. Any other answer skips the else branch and ends in the final
            // return with an empty list.
            if (!mandant.Result)
            {
                string Result_to_String = analyse.ErrorResult(ProviderName).ToString();
                if (Result_to_String == "OK")
                {
                    mandant.Mandantennummer = String.Empty;
                    liste_Mandant.Add(mandant);
                    return liste_Mandant;
                }
            }
            else
            {
                List<string> ampel_index_xml = new List<string>();
                //Enthält der Mandantenstamm index.xml?
                ampel_index_xml = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // More than one index.xml means several exports or years in one folder. The
                // message result is not used; the record is returned with Result false and no
                // client number, so the data is not read further.
                if (ampel_index_xml.Count > 1)
                {
                    string Result_to_String = mandant.Error_AnzahlJahre_Result(ampel_index_xml.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ampel_index_xml.Clear();
                    mandant.Mandantennummer = String.Empty;
                    mandant.Result = false;
                    liste_Mandant.Add(mandant);
                    return liste_Mandant;
                }
                else if (ampel_index_xml.Count == 1)
                {
                    // Exactly one index.xml exists here, so FirstOrDefault always returns its
                    // path.
                    string path_index_xml = ampel_index_xml.FirstOrDefault();
                    ////******************************************************
                    //Einlesen index.xml für Mandantenstamm
                    //******************************************************
                    if (File.Exists(path_index_xml))
                    {
                        fi = new FileInfo(path_index_xml);
                        List<string> inner = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        doc.Load(fi.FullName);
                        // Every DataSupplier element is read. If there are several, the loop below
                        // overwrites the fields, so the last one wins.
                        XmlNodeList listNodes = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i <= listNodes.Count - 1; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones. For example
                            // "<Name>A</Name><Location>B</Location><Comment>C</Comment>" becomes
                            // "<Name>A<Name><Location>B<Location><Comment>C<Comment>". Slashes
                            // inside the values are removed as well.
                            inner.Add(listNodes[i].InnerXml.Replace("/", ""));
                        }
                        for (int i = 0; i <= inner.Count - 1; i++)
                        {
                            // The example string splits into "", "A", "", "B", "", "C", "", so
                            // index 1 holds the name and index 3 the location. Without a Location
                            // element index 3 is out of range and throws.
                            string[] NameUndOrt = inner[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                            // An escaped ampersand in the name becomes the word "und".
                            string Name = NameUndOrt[1].Replace("&amp;", "und");
                            string Ort = NameUndOrt[3];
                            mandant.Name1 = Name;
                            mandant.Kurzbezeichnung = Name;
                            mandant.Ort = Ort;
                            // PathOriginalFibu points at the folder that contains index.xml, not
                            // at PathZeitraum.
                            mandant.PathOriginalFibu = fi.DirectoryName;
                            mandant.Provider = NameDerKlasse.Split('.').Last();
                            mandant.Result = true;
                        }
                    }
                    ////******************************************************
                    //Zeitraum für Mandantenstamm
                    ////******************************************************
                    if (File.Exists(path_index_xml))
                    {
                        try
                        {
                            // Step two: the fiscal year comes from the Validity period of the
                            // table whose URL sorts first.
                            List<string> list_URL = new List<string>();
                            fi = new FileInfo(path_index_xml);
                            mandant.PathOriginalFibu = fi.DirectoryName;
                            XmlDocument doc = new XmlDocument();
                            try
                            {
                                doc.Load(fi.FullName);
                                XmlNodeList xnList_URL = doc.DocumentElement.GetElementsByTagName("URL");
                                for (int i = 0; i < xnList_URL.Count; i++)
                                {
                                    list_URL.Add(xnList_URL[i].InnerXml);
                                }
                                // URLs are sorted as strings, so the table compared first in the
                                // loop below does not depend on the order of the elements in the
                                // file.
                                list_URL = list_URL.OrderBy(q => q).ToList();
                            }
                            catch (Exception)
                            {
                            }
                            Zeitraum zeitraum = new Zeitraum();
                            List<Zeitraum> listTables = new List<Zeitraum>();
                            XmlDocument doc2 = new XmlDocument();
                            doc2.Load(fi.FullName);
                            // index.xml is loaded a second time; all Table elements below Media
                            // are candidates for the URL match.
                            XmlNodeList excel_Table = doc2.DocumentElement.SelectNodes("//Media//Table");
                            try
                            {
                                // For each sorted URL, every Table is scanned. A Table without a
                                // URL child throws here, and the empty catch below ends the whole
                                // search with the periods gathered so far.
                                for (int i = 0; i < list_URL.Count; i++)
                                {
                                    foreach (XmlNode xndTable in excel_Table)
                                    {
                                        if ((xndTable.SelectSingleNode("URL").InnerText ?? "") == (list_URL[i] ?? ""))
                                        {
                                            var Validity = xndTable.SelectSingleNode("Validity");
                                            if (Validity != null)
                                            {
                                                try
                                                {
                                                    // Only the first child of Validity that has both
                                                    // From and To is used. A child missing either
                                                    // throws, is skipped by the continue, and the next
                                                    // child is tried.
                                                    foreach (XmlNode xndPeriod in Validity.ChildNodes)
                                                    {
                                                        zeitraum = new Zeitraum();
                                                        zeitraum.Datei = list_URL[i];
                                                        try
                                                        {
                                                            zeitraum.Anfang = xndPeriod.SelectSingleNode("From").InnerText;
                                                            zeitraum.Ende = xndPeriod.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception)
                                                        {
                                                            continue;
                                                        }
                                                        listTables.Add(zeitraum);
                                                        // One period per matching table; the break stops at
                                                        // the first complete period.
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
                            //******************************************************

                            List<string> Ergebnis = new List<string>();
                            if (listTables.Count > 0)
                            {
                                // Only the first collected period is used, which belongs to the
                                // first sorted URL that had a complete Validity entry.
                                foreach (Zeitraum zeit in listTables)
                                {
                                    Ergebnis.Add(zeit.Anfang + ";" + zeit.Ende);
                                    //Beginn des Wirtschaftsjahr
                                    break;
                                }
                                // Index 0 is the start date text and index 1 the end date text.
                                var zeit2WJ = Ergebnis[0].Split(';');
                                // In a format string "/" stands for the culture's date separator.
                                // With de-DE that separator is ".", so "dd/MM/yyyy" accepts a text
                                // such as "01.01.2023".
                                string[] formate = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss",
                   "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt",
                   "M/d/yyyy hh tt", "M/d/yyyy h:mm",
                   "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm",
                   "M/dd/yyyy hh:mm"};
                                DateTime dateTime;
                                // Only the start date is checked. If it parses, both start and end
                                // are cut by position: "01.01.2023" gives day "01", month "01" and
                                // year "2023". The end must have the same layout, or Substring
                                // throws and the message below is shown.
                                if (DateTime.TryParseExact(zeit2WJ[0], formate, new CultureInfo("de-DE"), DateTimeStyles.None, out dateTime))
                                {
                                    mandant.WjBeginn = zeit2WJ[0];
                                    mandant.WjBeginnTag = zeit2WJ[0].Substring(0, 2);
                                    mandant.WjBeginnMonat = zeit2WJ[0].Substring(3, 2);
                                    mandant.WjBeginnJahr = zeit2WJ[0].Substring(6, 4);
                                    mandant.Jahr = mandant.WjBeginnJahr;
                                    mandant.WjEnde = zeit2WJ[1];
                                    mandant.WjEndeTag = zeit2WJ[1].Substring(0, 2);
                                    mandant.WjEndeMonat = zeit2WJ[1].Substring(3, 2);
                                    mandant.WjEndeJahr = zeit2WJ[1].Substring(6, 4);
                                }
                                else 
                                {
                                    // Fallback for the compact form yyyyMMdd: "20230101" gives
                                    // year "2023" (0,4), month "01" (4,2) and day "01" (6,2), and
                                    // WjBeginn is rebuilt as "01.01.2023". A text shorter than
                                    // eight characters throws and ends up in the message below.
                                    mandant.WjBeginnTag = zeit2WJ[0].Substring(6, 2);
                                    mandant.WjBeginnMonat = zeit2WJ[0].Substring(4, 2);
                                    mandant.WjBeginnJahr = zeit2WJ[0].Substring(0, 4);
                                    mandant.Jahr = mandant.WjBeginnJahr;
                                    mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                                    mandant.WjEndeTag = zeit2WJ[1].Substring(6, 2);
                                    mandant.WjEndeMonat = zeit2WJ[1].Substring(4, 2);
                                    mandant.WjEndeJahr = zeit2WJ[1].Substring(0, 4);
                                    mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any failure in the period step only shows this notice. The record
                            // keeps the name and place already set, and processing continues with
                            // the account step.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                    //******************************************************
                    //Prüfung Skr auf Personen- oder Sachkonten "kontostammdaten.csv"
                    //******************************************************
                    try
                    {
                        // Step three reads kontostammdaten.csv. Any exception, for example a row
                        // with fewer than four columns or a key account number that is not
                        // numeric, is swallowed by the empty catch below, so the rest of this step
                        // is skipped and the record keeps what was set before.
                        List<string> asc_dat = new List<string>();
                        List<string> asc_data = new List<string>();
                        List<int> asc_Laenge_Personenkonten = new List<int>();
                        List<int> asc_Laenge_Debitoren = new List<int>();
                        List<int> asc_Laenge_Kreditoren = new List<int>();
                        // If several files match, only the first one found is read.
                        asc_dat = Directory.EnumerateFiles(PathZeitraum, "kontostammdaten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        if (asc_dat.Count > 0)
                        {
                            // Column layout used by the lookups below: column 1 holds the account
                            // number, column 2 the account kind ("1" for ledger accounts) and
                            // column 3 a description that is matched by its prefix.
                            int intIndex_EntspricktKontenart = 3;
                            int intIndex_Konto = 1;
                            string skr_konto_Bank = string.Empty;
                            string skr_konto_Forderungen = string.Empty;
                            string skr_konto_Geldtransit = string.Empty;
                            string skr_konto_Kasse = string.Empty;
                            string skr_konto_Personal = string.Empty;
                            string skr_konto_SaldovortragSachkonten = string.Empty;
                            string skr_konto_Verbindlichkeiten = string.Empty;
                            // Every line is split on ";" and stripped of quotes individually. The
                            // header line, if present, cannot match because its kind column is not
                            // "1".
                            asc_data = File.ReadAllLines(asc_dat[0], encoding).ToList();
                            #region ZahlungsmittelKonto "Bank"
                            // The first ledger account whose description starts with "bank"
                            // becomes the bank account. The following regions do the same with
                            // other prefixes and stop at their first hit.
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    skr_konto_Bank = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    // Going through Int64 removes leading zeros, so "0001200" is
                                    // stored as "1200". A non-numeric number throws and ends the
                                    // whole step.
                                    skr_konto_Bank = Convert.ToString(Convert.ToInt64(skr_konto_Bank));
                                    break;
                                }
                            }
                            #endregion
                            #region Forderungen"
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                                {
                                    skr_konto_Forderungen = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    skr_konto_Forderungen = Convert.ToString(Convert.ToInt64(skr_konto_Forderungen));
                                    break;
                                }
                            }
                            #endregion
                            #region ZahlungsmittelKonto "Geldtransit"
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    skr_konto_Geldtransit = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    skr_konto_Geldtransit = Convert.ToString(Convert.ToInt64(skr_konto_Geldtransit));
                                    break;
                                }
                            }
                            #endregion
                            #region ZahlungsmittelKonto "Kasse"
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    skr_konto_Kasse = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    skr_konto_Kasse = Convert.ToString(Convert.ToInt64(skr_konto_Kasse));
                                    break;
                                }
                            }
                            #endregion
                            #region Personal
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                {
                                    skr_konto_Personal = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    skr_konto_Personal = Convert.ToString(Convert.ToInt64(skr_konto_Personal));
                                    break;
                                }
                            }
                            #endregion
                            #region "Saldenvorträge Sachkonten"
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                                {
                                    skr_konto_SaldovortragSachkonten = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    skr_konto_SaldovortragSachkonten = Convert.ToString(Convert.ToInt64(skr_konto_SaldovortragSachkonten));
                                    break;
                                }
                            }
                            #endregion
                            #region "Verbindlichkeiten"
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "1" &
                                    asc_data[i].Split(';').ElementAt(intIndex_EntspricktKontenart).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                {
                                    skr_konto_Verbindlichkeiten = asc_data[i].Split(';').ElementAt(intIndex_Konto).Replace("\"", string.Empty);
                                    skr_konto_Verbindlichkeiten = Convert.ToString(Convert.ToInt64(skr_konto_Verbindlichkeiten));
                                    break;
                                }
                            }
                            #endregion
                            // Hands all seven key accounts to SkrParameter; any prefix that
                            // matched no row is passed as an empty string.
                            mandant.SkrParameter(mandant, skr_konto_Bank, skr_konto_Forderungen, skr_konto_Geldtransit, skr_konto_Kasse, skr_konto_Personal, skr_konto_SaldovortragSachkonten, skr_konto_Verbindlichkeiten);
                            mandant.Art_Laenge_Sachkonten = "ermittelt";
                        }
                        if (asc_data.Count > 0)
                        {
                            for (int i = 0; i < asc_data.Count; i++)
                            {
                                // Only rows of kind "2" or "3" count as personal accounts for the
                                // length statistics; rows of kind "0" and the header line are left
                                // out.
                                if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "2" ||
                                    asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "3")
                                {
                                    string result = asc_data[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                                    if (!string.IsNullOrEmpty(result))
                                    {
                                        double Laenge_Personenkonten;
                                        // The double round-trip removes leading zeros before the
                                        // length is taken, so "010000" counts as 5 digits, not 6.
                                        if (double.TryParse(result, out Laenge_Personenkonten))
                                        {
                                            result = Laenge_Personenkonten.ToString();
                                        }
                                        // Kind "2" goes to the debtor lengths and kind "3" to
                                        // the creditor lengths; every length also goes into the
                                        // combined list.
                                        if (asc_data[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Equals("2"))
                                        {
                                            //Debitoren
                                            asc_Laenge_Debitoren.Add(result.Length);
                                        }
                                        else
                                        {
                                            //Kreditoren
                                            asc_Laenge_Kreditoren.Add(result.Length);
                                        }
                                        //Personenkonten
                                        asc_Laenge_Personenkonten.Add(result.Length);
                                    }
                                }
                            }
                        }
                        // Personen_Laengen evaluates the collected lengths and can set Result to
                        // false. In that case the record is returned at once without a client
                        // number and without reading dtb_mandant2.csv.
                        mandant.Personen_Laengen(mandant, asc_Laenge_Debitoren, asc_Laenge_Kreditoren, asc_Laenge_Personenkonten);
                        if (mandant.Result == false)
                        {
                            mandant.Mandantennummer = String.Empty;
                            liste_Mandant.Add(mandant);
                            return liste_Mandant;
                        }
                        // The personal-account length is marked as derived only when
                        // Personen_Laengen produced a value.
                        if (!string.IsNullOrEmpty(mandant.LaengePersonenkonten))
                        {
                            mandant.Art_Laenge_Personenkonten = "ermittelt";
                        }
                        asc_Laenge_Personenkonten.Clear();
                        asc_dat.Clear();
                        asc_data.Clear();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Kontostammdaten", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    #region Import von Datagate oder Faktoren Pro
                    //******************************************************
                    //Einlesen aus dtb_mandant2.csv
                    //******************************************************
                    List<string> ampel_torderel = new List<string>();
                    // Step four: this file name is matched as written, and a hit anywhere below
                    // PathZeitraum hands the whole list of found paths to
                    // MandantenstammGespeichert.
                    ampel_torderel = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                    if (ampel_torderel.Count > 0)
                    {
                        mandant.MandantenstammGespeichert(mandant, ampel_torderel);
                    }
                    #endregion
                    // The record is added even when earlier steps failed quietly, so callers must
                    // check its fields.
                    liste_Mandant.Add(mandant);
                }
            }
            // Reached with an empty list when no index.xml was found or when a manual check failed
            // without an "OK".
            return liste_Mandant;
        }

        /// <summary>
        /// Entry point of the import. It picks the two source files from faktoren.Path_Import
        /// according to the selected parts, rebuilds the column dictionaries, and then reads
        /// accounts before bookings.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string pathBuchungsdaten = string.Empty;
            string pathKontenplan = string.Empty;
            // All CSV files below Path_Import are scanned. If a name occurs more than once, the
            // last path found overwrites the earlier one.
            foreach (string datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(datei);
                string dateiToLower = fi.Name.ToLower();
                if (dateiToLower.Equals("kontostammdaten.csv"))
                {
                    // The account master file is read when any of ledger accounts, debtors or
                    // creditors is selected; Konten itself then imports all three kinds.
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathKontenplan = fi.FullName;
                    }
                }
                else if (dateiToLower.Equals("buchungssaetze_gdpdu.csv"))
                {
                    // Bookings are read from buchungssaetze_gdpdu.csv, not from the booking file
                    // that CanConvert checks for.
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchungsdaten = fi.FullName;
                    }
                }
            }
            //******************************************************
            //Index.xml nach dem Vorkommen der Felder durchsuchen und in Dictionary speichern...
            //******************************************************
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            // DatenfelderErmitteln runs unconditionally just above, so both dictionaries are fresh
            // here. If it found no index.xml they are empty, and both readers then skip every row
            // because the "kto" column cannot be found.
            if (!string.IsNullOrEmpty(pathKontenplan))
            {
                Konten(pathKontenplan, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(pathBuchungsdaten))
            {
                Verrechnungskonto_Buchungen(pathBuchungsdaten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        #region Datenfelder Ermitteln
        /// <summary>
        /// Maps each column name of the two CSV tables to its zero-based position, using the field
        /// descriptions of index.xml. The index.xml next to buchungssaetze_gdpdu.csv is used for
        /// both tables, so without that booking file both dictionaries stay empty.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // New dictionaries on every call, so columns from an earlier import never carry over.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            string datei_index_xml = "index.xml";
            List<string> ampel_filesearch = new List<string>();
            // Only the first match is used to locate the folder.
            ampel_filesearch = Directory.EnumerateFiles(faktoren.Path_Import, "buchungssaetze_gdpdu.csv".ToLower(), SearchOption.AllDirectories).ToList();
            if (ampel_filesearch.Count > 0)
            {
                // The DirectoryInfo is built from the file path; its Parent is the folder
                // containing the file, where index.xml is expected.
                DirectoryInfo di_path = new DirectoryInfo(ampel_filesearch.First());
                di_path = di_path.Parent;
                if (File.Exists(Path.Combine(di_path.FullName, datei_index_xml)))
                {
                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        XmlNode xnlist_FieldDescription_Column;
                        doc.Load(Path.Combine(di_path.FullName, datei_index_xml));
                        // Each Table element below Media is checked against both file names. URLs
                        // are matched by a lower-cased substring, so a relative path or a
                        // different letter case still matches.
                        XmlNodeList xnList2 = doc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode node2 in xnList2)
                        {
                            if ((node2.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontostammdaten.csv"))
                            {
                                //######################################################
                                //Auslesen Kontenplan
                                //######################################################
                                xnlist_FieldDescription_Column = node2.SelectSingleNode("VariableLength");
                                // The whole VariableLength block is read; a Table without it
                                // throws on the null node and is skipped by the continue below.
                                try
                                {
                                    // i is the column position. It advances only for children that
                                    // have a Name, so a child without one is skipped and does not
                                    // shift later columns. For example, children named kto, bez1
                                    // and ktoart get 0, 1 and 2.
                                    int i = 0;
                                    foreach (XmlNode node_Column in xnlist_FieldDescription_Column.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = node_Column.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        // A repeated name keeps its first position, but i still
                                        // advances, so the columns after it stay aligned with the
                                        // CSV.
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(df.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(df.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            // Same mapping for the booking table, filling Dict_Buchungen.
                            if ((node2.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungssaetze_gdpdu.csv"))
                            {
                                //######################################################
                                //Auslesen der aufbereiteten Buchungsdaten
                                //######################################################
                                xnlist_FieldDescription_Column = node2.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode node_Column in xnlist_FieldDescription_Column.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = node_Column.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(df.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(df.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // A load or parse error of index.xml stops the mapping. Entries added
                        // before the error stay in the dictionaries, and DatenEinlesen still calls
                        // both readers afterwards.
                        MessageBox.Show(e.Message + Environment.NewLine + Environment.NewLine +
                            "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
                            Environment.NewLine + Environment.NewLine +
                            "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                            "Index.xml",
                            MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
                else
                {
                    // Without index.xml in that folder both dictionaries stay empty, so the later
                    // readers skip every row.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln",
                        MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                ampel_filesearch.Clear();
            }
        }
        #endregion
        #region KONTEN
        /// <summary>
        /// Imports the chart of accounts. Each row becomes a ledger account, a debtor or a creditor
        /// depending on its "ktoart" value; a dotted converted number also yields a sub-account.
        /// Rows with invalid numbers go to hint lists, and a cancelled range dialog or a non-"OK"
        /// error answer ends the method early without the final sorting.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row is already split on ";"; the values still carry their quotes, which are
            // removed field by field below.
            List<string[]> dat_buchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var row in dat_buchungen)
            {
                zaehler++;
                // All three account objects are created per row, and the row's fields are written
                // to the ledger account first. A personal account copies them afterwards.
                int ampel = 0;
                string altKontoArt = string.Empty;
                Sachkonto stammsachkonto = new Sachkonto();
                Unterkonto stammunterkonto = new Unterkonto();
                Personenkonto stammpersonenkonto = new Personenkonto();
                try
                {
                    // Accounts are dated at the start of the fiscal year and carry the new client
                    // number.
                    stammsachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammpersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammpersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    //Kontonummer des alten Kontenrahmens
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("kto", out ampel))
                    {

                        // Quotes are removed, and the double round-trip drops leading zeros, so
                        // "00420" becomes "420" before conversion.
                        stammsachkonto.AltKonto = row[ampel].Replace("\"", "");
                        double Stamm;
                        if (double.TryParse(stammsachkonto.AltKonto, out Stamm))
                        {
                            stammsachkonto.AltKonto = Stamm.ToString();
                        }
                        // Converts the old number to the target chart. If the result is not
                        // numeric, the row is rejected.
                        stammsachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammsachkonto.AltKonto, faktoren.KrWechselAktiv);
                        double Ziffer_Konen;
                        if (double.TryParse(stammsachkonto.KONTO, out Ziffer_Konen))
                        {
                            //Alles Ok
                        }
                        else
                        {
                            //Zahlen waren ungültig, die Zeile wird nicht berücksichtigt
                            if (!faktoren.KrWechselAktiv)
                            {
                                // Without a chart change the invalid row is kept in the hint list
                                // for display. With a chart change it is dropped silently.
                                stammsachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(stammsachkonto);
                                continue;
                            }
                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        // Without a "kto" column no row can be imported, so every row is skipped.
                        continue;
                    }
                    // The first description fills both the short and the long name.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("bez1", out ampel))
                    {
                        stammsachkonto.KURZBEZ = row[ampel].Replace("\"", "");
                        stammsachkonto.BEZEICHNUNG = row[ampel].Replace("\"", "");
                    }
                    //##################################################
                    //Sachkonten
                    //Unterkonten die oberhalb der Sachkontenlaenge liegen
                    //##################################################
                    string[] sKonto_to_Unterkonto = stammsachkonto.KONTO.Split('.');
                    // A dot in the converted number marks a sub-account. For example "1200.01"
                    // gives ledger account "1200" and sub-account part "01". The sub-account takes
                    // the description, and the ledger account's names are cleared.
                    if (sKonto_to_Unterkonto.Length > 1)
                    {
                        stammsachkonto.KONTO = sKonto_to_Unterkonto[0];
                        // The new client number must be numeric here, or Convert.ToInt64 throws
                        // and the row goes to the error handler below.
                        stammunterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn,
                            sKonto_to_Unterkonto[1], stammsachkonto.BEZEICHNUNG, sKonto_to_Unterkonto[0]);
                        stammsachkonto.KURZBEZ = "";
                        stammsachkonto.BEZEICHNUNG = "";
                    }
                    //##################################################
                    //Kontenart bestimmen
                    //##################################################
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("ktoart", out ampel))
                    {
                        // Kind "0" rows are skipped entirely. If the column is missing,
                        // altKontoArt stays empty and the row takes the personal-account path
                        // below but lands in neither list.
                        altKontoArt = row[ampel].Replace("\"", "");
                        //SKR04
                        //0 = keine Personenkonten
                        //1 = Sachkonten
                        //2 = Debitoren
                        //3 = Kreditoren
                        if (altKontoArt == "0")
                        {
                            continue;
                        }
                    }
                    //SKR04
                    //Sachkonto wird eine "1"
                    //Debitor wird eine "2"
                    //Kreditor wird eine "3"
                    if (altKontoArt == "1")
                    {
                        // Ledger accounts are typed "S". Only numeric numbers are extended, via
                        // Sachkonto_Nummern_Erweitern, to the target length.
                        stammsachkonto.TypKonto = "S";
                        double prove_Number;
                        if (double.TryParse(stammsachkonto.KONTO, out prove_Number))
                        {
                            stammsachkonto.Sachkonto_Nummern_Erweitern(stammsachkonto, faktoren);
                        }
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammsachkonto);
                        // The sub-account is added only together with a ledger account and only
                        // when UnterkontoSachkontoErmitteln marked it with "UK".
                        if (stammunterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammunterkonto);
                        }
                    }
                    else
                    {
                        // Personal accounts reuse the number and names already prepared on the
                        // ledger account object.
                        stammpersonenkonto.AltKonto = stammsachkonto.AltKonto;
                        stammpersonenkonto.KONTO = stammsachkonto.KONTO;
                        double prove_Number;
                        if (double.TryParse(stammpersonenkonto.KONTO, out prove_Number))
                        {
                            // A multiplier above 1 scales the number, e.g. 10000 with multiplier
                            // 10 becomes 100000.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                stammpersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammpersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // The result must lie between the first debtor number and the last
                            // creditor number of the new chart, both ends included.
                            if (!(Convert.ToInt64(stammpersonenkonto.KONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(stammpersonenkonto.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren))
                            {
                                //Konflikt mit Kreditoren/Debitoren-Interval Skr
                                if (stammpersonenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                {
                                    // OK in the dialog keeps the account out of the import and
                                    // lists it in the hints. Any other answer returns at once,
                                    // leaving the lists unsorted and the rest of the file unread.
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammpersonenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                        stammpersonenkonto.KURZBEZ = stammsachkonto.KURZBEZ;
                        stammpersonenkonto.BEZEICHNUNG = stammsachkonto.BEZEICHNUNG;
                        // Only personal accounts get the second description.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("bez2", out ampel))
                        {
                            stammpersonenkonto.BEZEICHNUNG2 = row[ampel].Replace("\"", "");
                        }
                        //SKR04
                        //Debitor wird eine "2"
                        //Kreditor wird eine "3" 
                        if (altKontoArt == "2")
                        {
                            // Kind "2" goes to debtors and "3" to creditors; any other kind is
                            // dropped here.
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(stammpersonenkonto);
                        }
                        else if (altKontoArt == "3")
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(stammpersonenkonto);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides per failing row: "OK" continues with the next row,
                    // anything else stops the whole method without sorting.
                    if (stammsachkonto.ErrorResult(ex, (long)zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            dat_buchungen.Clear();
            //Sortierung vor dem Import der dataset
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Sachkonto>();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Unterkonto>();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
        }
        #endregion
        /// <summary>
        /// Imports the bookings. Each row becomes one Buchung whose counter account is either the
        /// clearing account (key 4) or, for balance carryforwards, the carryforward account of its
        /// kind (key 7). Rows on skipped accounts, rows with a rejected account and rows with a
        /// zero saldo are not added.
        /// </summary>
        private void Verrechnungskonto_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts in the file use "." as the decimal point, so "1234.56" parses as 1234.56
            // independent of the machine's culture.
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> dat_buchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int intzaeler = 0;
            // intzaeler counts every row, skipped ones included, and is used as the row number in
            // the messages.
            foreach (var row in dat_buchungen)
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                string KontenArt = string.Empty;
                string Bezeichnung = string.Empty;
                intzaeler++;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int ampel;
                    //##################################################
                    //Kontoart zur Unterscheidung der Kontenart ala (SKR03)
                    //"0" Personenkonten / Kostenstelle auch als "0" (SKR04)
                    //"1" Sachkonten
                    //"2" Debitoren
                    //"3" Kreditoren
                    //##################################################
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktoart", out ampel))
                    {
                        // The account kind is read first because both the account truncation and
                        // the carryforward choice below depend on it.
                        KontenArt = row[ampel].Replace("\"", "").Replace(";", "");
                    }
                    //######################################################
                    //Altkonto Ermitteln
                    //######################################################
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("kto", out ampel))
                    {
                        // Quotes are removed, and the double round-trip drops leading zeros, so
                        // "0012000" becomes "12000".
                        buchung.AltKonto = row[ampel].Replace("\"", "");
                        double Altkonto_Zahl;
                        if (double.TryParse(buchung.AltKonto, out Altkonto_Zahl))
                        {
                            buchung.AltKonto = Altkonto_Zahl.ToString();
                        }
                        // Ledger account numbers longer than the target length keep only their
                        // leading digits. With length 4, "120001" becomes "1200".
                        if (KontenArt == "1" && buchung.AltKonto.Count() > faktoren.Neu_Skr_Laenge_Sachkonten)
                        {
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Neu_Skr_Laenge_Sachkonten));
                        }
                        bool skip_Konto = false;
                        double Altkonto;
                        // Numeric numbers are passed to the skip check in their Int64 form; other
                        // numbers are passed as they stand.
                        if (double.TryParse(buchung.AltKonto, out Altkonto))
                        {
                            skip_Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip_Konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                        if (skip_Konto)
                        {
                            continue;
                        }
                        //######################################################
                        //Sachkonto
                        //Personenkonto
                        //Unterkonto
                        //######################################################                        
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                    //Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ggkto", out ampel))
                    {
                        // The original counter account is kept in free field 1 and its converted
                        // form in free field 2; the real counter account is set further below.
                        buchung.AltGegenkonto = row[ampel].Replace("\"", "");
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }
                    //######################################################
                    //zusaetzlich "periode" extrahieren
                    //WJ-Monat
                    //######################################################
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("periode", out ampel))
                    {
                        row[ampel] = row[ampel].Replace("\"", string.Empty);
                        int prove_Number;
                        // WjMonat is set only when the period text, with "EB" read as 1, is a plain
                        // integer; otherwise it keeps its previous value before the booking date
                        // is computed from it.
                        if (int.TryParse(row[ampel].Replace("EB", "1"), out prove_Number))
                        {
                            buchung.WjMonat = Convert.ToInt32(row[ampel].Replace("\"", string.Empty).Replace("EB", "1"));
                        }
                        //BUCHUNGSDATUMTAG Wj-Beginn + Wirtschaftsjahr in Monate
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        //Zusätzlich den Kalendermonat ermitteln und speichern, erforderlich bei Intervallstammdaten
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        // The calendar month and year are read back from the short date string,
                        // which is parsed with the same culture that formatted it.
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    //######################################################
                    //Belegdatum
                    //Format YYYYMMDD
                    //######################################################
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("bel_datum", out ampel))
                    {
                        string tag = string.Empty;
                        string monat = string.Empty;
                        string jahr = string.Empty;
                        string belegdatum = row[ampel].Replace("\"", "");
                        // Eight characters are read as yyyyMMdd: "20230315" becomes "15.03.2023".
                        if (belegdatum.Count() == 8)
                        {
                            jahr = belegdatum.Substring(0, 4);
                            monat = belegdatum.Substring(4, 2);
                            tag = belegdatum.Substring(6, 2);
                        }
                        else if (belegdatum.Count() == 7)
                        {
                            // Seven characters are read as a one-digit month: "2023315" becomes
                            // year "2023", month "3" and day "15", giving "15.3.2023".
                            jahr = belegdatum.Substring(0, 4);
                            monat = belegdatum.Substring(4, 1);
                            tag = belegdatum.Substring(5, 2);
                        }
                        else
                        {
                            // After this notice BELEGDATUM becomes "..", Convert.ToDateTime
                            // throws, and the row goes to the error handler below.
                            MessageBox.Show("ungültiges Belegdatum in Zeile " + intzaeler.ToString(), "Buchungsaetze_GDPdU.csv");
                        }
                        buchung.BELEGDATUM = tag + "." + monat + "." + jahr;
                        // The receipt date is checked against the booking date taken from the
                        // period.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("belnr", out ampel))
                    {
                        // Receipt number and text are copied without quotes; semicolons are also
                        // removed from the text.
                        buchung.BELEGNR = row[ampel].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("bel_text1", out ampel))
                    {
                        buchung.BUCHUNGSTEXT = row[ampel].Replace("\"", "").Replace(";", "");
                    }
                    //Betrag
                    //Soll
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag_soll", out ampel))
                    {
                        // Debit and credit are stored separately; only the saldo below decides
                        // whether the row is kept.
                        buchung.BetragSoll = Convert.ToDouble(row[ampel].Replace("\"", ""), cultureInfo);
                    }
                    //Haben
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag_hab", out ampel))
                    {
                        buchung.BetragHaben = Convert.ToDouble(row[ampel].Replace("\"", ""), cultureInfo);
                    }
                    //Saldo
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag_saldo", out ampel))
                    {
                        buchung.BETRAG = Convert.ToDouble(row[ampel].Replace("\"", ""), cultureInfo);
                    }
                    // A row whose saldo is zero is dropped even if its debit or credit column is
                    // not zero.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    //##################################################
                    //Buchungsschluessel 4-Standard Buchung
                    //Saldenvorträge werden als Buchungsschluessel 7 gebucht
                    //##################################################
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ggkto_bez", out ampel))
                    {
                        Bezeichnung = row[ampel].Replace("\"", "");
                    }
                    // A counter account description containing "saldenvorträge" marks an opening
                    // balance row, which is booked against the carryforward account of its kind.
                    if (Bezeichnung.ToLower().Contains("saldenvorträge"))
                    {
                        //Gegenkonto wird der Saldo-Vortrag der Sachkonten
                        if (KontenArt == "1")
                        {
                            // Kind "1" uses the ledger carryforward account. The following
                            // if/else-if is a separate check, so it does not overwrite this value.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        //Gegenkonto wird der Saldo-Vortrag der Debitoren
                        if (KontenArt == "2")
                        {
                            // Kind "2" uses the debtor and kind "3" the creditor carryforward
                            // account. Other kinds keep no counter account from this branch.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        //Gegenkonto wird der Saldo-Vortrag der Kreditoren
                        else if (KontenArt == "3")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        // Key 7 marks the carryforward, and the saldo is also stored as the
                        // carryforward amount.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        //Gegenkonto wird das interne SKr-Fach
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        //Buchungsschluessel 4-Standard Buchung
                        buchung.BUCHUNGSSL = "4";
                    }
                    // Only rows that passed every check above reach the list, in file order.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // ErrorResult decides per failing row: "OK" continues with the next row,
                    // anything else stops the method, keeping the bookings added so far.
                    if (buchung.ErrorResult(ex, (long)intzaeler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            // The parsed rows are released; the bookings live on in
            // thirdPartyProvidersImport.ListeBuchung.
            dat_buchungen.Clear();
        }
        #endregion
    }
}
