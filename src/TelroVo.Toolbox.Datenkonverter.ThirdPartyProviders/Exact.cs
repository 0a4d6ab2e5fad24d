/*
 * Implements IThirdPartyProvider for an export folder made of CSV files plus an index.xml, and
 * turns it into client, account, balance and booking data. CanConvert looks only at file names,
 * and MandantenstammAusWirtschaftsjahr scans the folder to build one Mandantenstamm with name,
 * place, fiscal-year dates and account lengths. DatenEinlesen reads the selected CSV files into
 * string lists and hands them to private builders, which append to a ThirdPartyProvidersImport.
 * Every file read uses the shared encoding property, and every method that processes CSV lines
 * parses each line with TextFieldParser, first honouring quotes and, if that throws, again without
 * them. Row errors go through ErrorResult dialogs, where OK skips the row and anything else stops
 * that builder, and bookings come either from the journal or from the balance lists, depending on
 * faktoren.Aufbereitung_Buchungssatz.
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
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for the export folder of the online bookkeeping package. It detects the client from
    /// index.xml and glaccounts.csv, then imports accounts, balance lists and journal entries into
    /// a ThirdPartyProvidersImport.
    /// </summary>
    public class Exact : IThirdPartyProvider
     {

        #region Eigenschaften automatische Erkennung

        /// <summary>
        /// The returned text never changes. In DatenEinlesen, journal rows and monthly
        /// carry-forwards derived from balance lists are booked against
        /// faktoren.Neu_Skr_VerrechnungsKonto, and the balance records use it as counter-account
        /// too. Only opening balances use carry-forward accounts.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Among the cbx_ and chk_ values, this is the only one with a setter, and it starts as
        /// true. The chk_ and Praefix_ values are read-only constants, so none of them reflects
        /// which files were actually found in the folder.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Constant false, as is Steuerschluessel_Verwaltung. No method of this class reads either
        /// value, so they only inform the caller.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// Both asset-accounting values are false. DatenEinlesen handles only accounts.csv, the
        /// three balance files and fintransactions.csv, and it has no branch for any other file.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        /// <summary>
        /// Enabled and checked by default. DatenEinlesen tests faktoren.Chk_Buchungen together with
        /// the file name fintransactions.csv. With that switch off, journal mode 0 produces no
        /// bookings.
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
        /// DatenEinlesen reads accounts.csv only when faktoren.Chk_Debitoren or
        /// faktoren.Chk_Kreditoren is set. The debtor master records themselves depend on the
        /// receivables balance list, not on this option.
        /// </summary>
        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Reported as checked while not enabled. The client data is produced by
        /// MandantenstammAusWirtschaftsjahr, not by DatenEinlesen.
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
        /// Both open-item values are false, and DatenEinlesen reads no open-item file.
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
        /// Ledger master accounts are built by Sachkonten from balancesglaccounts.csv, not from
        /// glaccounts.csv. glaccounts.csv is only scanned in MandantenstammAusWirtschaftsjahr, for
        /// named accounts such as bank and cash.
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
        /// faktoren.Chk_Saldenlisten gates all three balance files, and those same files are the
        /// source of the ledger, debtor and creditor master records. With that switch off,
        /// DatenEinlesen imports no accounts and no balances, and only journal bookings in mode 0
        /// remain.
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
        /// Free fields are filled only for journal bookings: BuchungenFinance copies column 32 into
        /// BU_FREIESFELD1 and column 31 into BU_FREIESFELD2.
        /// </summary>
        public bool FreieFelder
        {
            get { return true; }
        }

        /// <summary>
        /// Every booking method calls kontenrahmen_Alt.SkipKonto_Check on each row's old account
        /// and drops the rows it reports. The master-data and balance-record methods do not call
        /// it, so a skipped account can still appear as master data and as a balance.
        /// </summary>
        public bool skipKonten_Standard
        {
            get { return true; }
        }

        /// <summary>
        /// This encoding is used for every CSV read. A file in another encoding corrupts umlauts,
        /// so the prefix "saldenvorträge" is not found.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        #region Praefixverwaltung

        /// <summary>
        /// Prefix handling is off: each prefix flag is false and both prefix values are 0. No
        /// method in this class adds a prefix to account numbers.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get { return false; }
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
            get { return false; }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }
        #endregion

        /// <summary>
        /// Uses ToString, which this class does not override, so the value is the
        /// namespace-qualified type name. Callers inside the class take the part after the last
        /// dot.
        /// </summary>
        public string NameDerKlasse
        {
            get { return ToString(); }
        }

        #endregion

        /// <summary>
        /// Only names are checked, and no file is opened. Each flag can only change from false to
        /// true, so the order and repetition of paths do not matter. An empty sequence yields
        /// false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The three names are lower case because they are compared with the lower-cased file
            // name below. An upper-case literal here would never match.
            string sFileNameGLAccounts = "glaccounts.csv";
            string sFileNameFinTransactions = "fintransactions.csv";
            string sFileNameIndex = "index.xml";
            bool bIstEingelesen_GLAccounts = false;
            bool bIstEingelesen_FinTransactions = false;
            bool bIstEingelesen_Index = false;

            foreach (string Datei in FremdanbieterInfos)
            {
                FileInfo file_fintransactions = new FileInfo(Datei);
                if (file_fintransactions.Name.ToLower().Contains(sFileNameFinTransactions))
                {
                    bIstEingelesen_FinTransactions = true;
                }
                if (file_fintransactions.Name.ToLower().Contains(sFileNameGLAccounts))
                {
                    bIstEingelesen_GLAccounts = true;
                }
                if (file_fintransactions.Name.ToLower().Contains(sFileNameIndex))
                {
                    bIstEingelesen_Index = true;
                }
            }
            // All three files must be present. Matching uses Contains on the lower-cased name, so
            // a file such as "old_index.xml" also counts.
            return bIstEingelesen_FinTransactions & bIstEingelesen_GLAccounts &bIstEingelesen_Index;
        }

        /// <summary>
        /// A new one-entry list is built on each call. SetControls searches this list, so adding a
        /// name here makes SetControls accept that name too.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> Embedded_List = new List<string>
            {
                //Liste der integrierten Fremdanbieter
                "Exact Online"
            };

            return Embedded_List;
        }

        //<summary>
        //Prueft, ob der Anbieter zu den integrierten Fremdanbietern gehoert
        //</summary>
        //<param name="ProviderName">Name des fremden Anbieter</param>
        public bool SetControls(string ProviderName)
        {
            bool gefunden = false;

            // The comparison is exact and case-sensitive against the list of embedded providers.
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
        //<summary>
        //ermittelt den Mandantenstamm aus den Fremddaten
        //</summary>
        //<param name="ProviderName">Name des fremden Anbieter</param>
        //<param name="PathZeitraum">Path der Fremddaten</param>
        //<param name="ErkennungArt">manuell oder automatisch</param>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Builds exactly one Mandantenstamm from the export folder: name and place from
            // index.xml, fiscal year from the GLAccounts validity, and account lengths from the
            // CSV files.
            Analyse Analyse = new Analyse();
            // Each return below adds the same lmdt exactly once, so the caller always gets a
            // one-element list, whether detection worked or not. The early returns mark failure
            // with an empty Mandantennummer.
            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();
            FileInfo ExistsCheckDirektory;

            // All steps write into this one record. With several index.xml files or DataSupplier
            // elements, each pass overwrites the name, place, dates and path, so the last pass
            // wins.
            var lmdt = new Mandantenstamm();
            // Only the exact string "manuell" triggers the manual check. Any other value is
            // treated as automatic and counts as a successful check.
            if(ErkennungArt == "manuell")
            {
                // lmdt.Result is read right after this call to choose between the error path and
                // the detection scan.
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, lmdt);
            }
            else
            {
                lmdt.Result = true;
            }


            if (lmdt.Result == false)
            {
                // When the manual check fails and the user confirms, an entry with an empty client
                // number is returned. Otherwise execution falls through to the saved-client
                // lookup.
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    lmdt.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(lmdt);

                    return ListeMandantenstamm;
                }
            }
            else
            {
                //erstes Erkennungsmerkmal: glaccounts.csv mehrfach enthalten?
                List<string> faListMandantenstamm_index = new List<string>();
                // The search pattern is matched against the file system in every subfolder. Each
                // hit stands for one exported fiscal year.
                faListMandantenstamm_index = Directory.EnumerateFiles(PathZeitraum, "glaccounts.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // More than one glaccounts.csv means several years are mixed in one folder.
                // Detection then stops with an empty client number and Result false, so the caller
                // can tell that nothing was detected.
                if (faListMandantenstamm_index.Count > 1)
                {
                    // The number of glaccounts.csv files found and the part of NameDerKlasse after
                    // the last dot are passed to Error_AnzahlJahre_Result, and its result is
                    // turned into text.
                    string msgErrorUser = lmdt.Error_AnzahlJahre_Result(faListMandantenstamm_index.Count, NameDerKlasse.Split('.').Last()).ToString();
                    faListMandantenstamm_index.Clear();
                    lmdt.Mandantennummer = string.Empty;
                    lmdt.Result = false;
                    ListeMandantenstamm.Add(lmdt);

                    return ListeMandantenstamm;
                }

                try
                {
                    //2. Erkennungsmerkmal: index.xml?
                    foreach (string sIndexMandantenstamm in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        // Every index.xml under the path is handled in turn, even though only one
                        // glaccounts.csv was allowed above. The last file processed decides the
                        // stored values.
                        ExistsCheckDirektory = new FileInfo(sIndexMandantenstamm);

                        List<string> tempListDataSupplier = new List<string>();

                        XmlDocument xmlFile_Index = new XmlDocument();
                        // No resolver means DTDs and external entities in index.xml are never
                        // fetched while loading.
                        xmlFile_Index.XmlResolver = null;

                        xmlFile_Index.Load(ExistsCheckDirektory.FullName);

                        // GetElementsByTagName matches DataSupplier elements at any depth below
                        // the root element, so nested ones count as well.
                        XmlNodeList xNodes_DataSupplier = xmlFile_Index.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < xNodes_DataSupplier.Count; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones. For
                            // example, "<Name>A</Name><Location>B</Location>" becomes
                            // "<Name>A<Name><Location>B<Location>". A slash inside the company
                            // name or place is removed as well.
                            tempListDataSupplier.Add(xNodes_DataSupplier[i].InnerXml.Replace("/", ""));
                        }

                        // Each DataSupplier reloads index.xml and repeats the period lookup. The
                        // loaded document does not depend on the DataSupplier, so the dates found
                        // are the same in every pass.
                        for (int i = 0; i < tempListDataSupplier.Count; i++)
                        {
                            string[] trennen = { "<Name>", "<Location>", "<Comment>" };
                            // With the example above, the split gives ["", "A", "", "B", ...].
                            // Index 1 is the name and index 3 is the location. A DataSupplier
                            // without Name and Location has too few parts and throws into the
                            // catch below.
                            string[] liste = tempListDataSupplier[i].Split(trennen, StringSplitOptions.None);

                            // InnerXml keeps entities escaped, so a literal "&" arrives as "&amp;"
                            // and is stored as "und".
                            string firmenname = liste[1].Replace("&amp;", "und");
                            // This relies on Location being the second of the three tags inside
                            // the element. The split does not record which tag preceded a part, so
                            // with Comment placed before Location, index 3 would hold the comment
                            // text.
                            string ort = liste[3];

                            // Name1 and Kurzbezeichnung both get the full company name, with no
                            // shortening applied.
                            lmdt.Name1 = firmenname;
                            lmdt.Kurzbezeichnung = firmenname;
                            lmdt.Ort = ort;

                            lmdt.PathOriginalFibu = ExistsCheckDirektory.DirectoryName;

                            Zeitraum zeitraum = new Zeitraum();
                            List<Zeitraum> zeitraumInfo = new List<Zeitraum>();
                            XmlDocument xmlFile = new XmlDocument();
                            xmlFile.XmlResolver = null;

                            xmlFile.Load(ExistsCheckDirektory.FullName);

                            // The XPath finds Table elements anywhere below any Media element. A
                            // Table without a URL child throws on InnerText, and the enclosing
                            // catch then ends the scan of the remaining tables.
                            XmlNodeList nodelist = xmlFile.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                foreach (XmlNode mynodes in nodelist)
                                {
                                    // The URL is compared case-sensitively against
                                    // "GLAccounts.csv". The file search above is not, so a
                                    // differently cased URL finds no fiscal year.
                                    if ((mynodes.SelectSingleNode("URL").InnerText ?? "") == "GLAccounts.csv")
                                    {
                                        // If the matching Table has no Validity child, node is
                                        // null and the loop below throws. The empty catch right
                                        // after it swallows the exception, so no period is
                                        // recorded for that table.
                                        var node = mynodes.SelectSingleNode("Validity");
                                        try
                                        {
                                            // Only the first Validity child that has both From and
                                            // To is used. Children missing either are skipped by
                                            // the continue, and the break stops after the first
                                            // hit.
                                            foreach (XmlNode lst in node.ChildNodes)
                                            {
                                                // A new Zeitraum for each child keeps the partial
                                                // values of a skipped child, such as a From without
                                                // a To, out of the list.
                                                zeitraum = new Zeitraum();
                                                zeitraum.Datei = "GLAccounts.csv";
                                                try
                                                {
                                                    // From and To are copied as raw text. Their layout
                                                    // is only checked when the Substring calls below cut
                                                    // them apart.
                                                    zeitraum.Anfang = lst.SelectSingleNode("From").InnerText;
                                                    zeitraum.Ende = lst.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }
                                                zeitraumInfo.Add(zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }

                            List<string> bWj = new List<string>();
                            // Only the first period is taken, even if several tables matched.
                            foreach (Zeitraum item1 in zeitraumInfo)
                            {
                                bWj.Add(item1.Anfang + ";" + item1.Ende);

                                lmdt.WjBeginn = item1.Anfang;
                                lmdt.WjEnde = item1.Ende;
                                break;
                            }

                            // The dates must have a fixed dd.MM.yyyy layout. For example,
                            // "01.07.2023" gives day "01", month "07" and year "2023". If no
                            // period was found, WjBeginn is unset, and the exception is reported
                            // by the message box below.
                            lmdt.WjBeginnTag = lmdt.WjBeginn.Substring(0, 2);
                            lmdt.WjBeginnMonat = lmdt.WjBeginn.Substring(3, 2);
                            lmdt.WjBeginnJahr = lmdt.WjBeginn.Substring(6, 4);
                            // Jahr is the start year, so a fiscal year that crosses New Year is
                            // named after its first year.
                            lmdt.Jahr = lmdt.WjBeginnJahr;

                            // The end date is cut the same way. A value shorter than ten
                            // characters throws ArgumentOutOfRangeException, which the catch below
                            // reports, and the start parts set above stay as they are.
                            lmdt.WjEndeTag = lmdt.WjEnde.Substring(0, 2);
                            lmdt.WjEndeMonat = lmdt.WjEnde.Substring(3, 2);
                            lmdt.WjEndeJahr = lmdt.WjEnde.Substring(6, 4);

                            lmdt.PathOriginalFibu = ExistsCheckDirektory.DirectoryName;

                            // NameDerKlasse is the full type name, so the last dotted part yields
                            // "Exact".
                            lmdt.Provider = NameDerKlasse.Split('.').Last();

                        }
                    }
                }
                catch (Exception e)
                {
                    // A failure here only shows a message. Detection still goes on with the
                    // account-length scan.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                #region Sachkonten
                // Everything up to the saved-client lookup sits in one try with an empty catch. A
                // failure at any point leaves the remaining lengths unset, and execution goes on
                // at the lookup for dtb_mandant2.csv.
                try
                {
                    List<string> faListMandantenstamm_glaccounts_fuerSachkontenStellen = new List<string>();
                    List<string> listOriginalSachkonten = new List<string>();
                    // The Pe list collects lengths from both person files, De only from
                    // receivables and Kr only from payables. Personen_Laengen receives all three
                    // lists.
                    List<int> tempListPeKontoLaenge = new List<int>();
                    List<int> tempListKrKontoLaenge = new List<int>();
                    List<int> tempListDeKontoLaenge = new List<int>();

                    // At most one file can be found here, because more than one already returned
                    // above.
                    faListMandantenstamm_glaccounts_fuerSachkontenStellen = Directory.EnumerateFiles(PathZeitraum, "glaccounts.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (faListMandantenstamm_glaccounts_fuerSachkontenStellen.Count > 0) 
                    {
                        // In glaccounts.csv, column 0 holds the account number and column 1 the
                        // account name.
                        int index_Bezeichnung = 1;
                        int index_Konto = 0;

                        // SkrParameter receives these values in the order bank, debtors, transit,
                        // cash, EDV, ledger carry-forward, creditors. That order differs from the
                        // declaration order here, so keep it in mind when adding a scan.
                        string AltKonto_Scan_Bank = string.Empty;
                        string AltKonto_Scan_Debitoren = string.Empty;
                        string AltKonto_Scan_Geldtransit = string.Empty;
                        string AltKonto_Scan_Kasse = string.Empty;
                        string AltKonto_Scan_Sachkonten = string.Empty;
                        string AltKonto_Scan_Ebv = string.Empty;
                        string AltKonto_Scan_Kreditoren = string.Empty;

                        // Column indexes are applied to every line, including the first. A line
                        // with only one field makes ElementAt(1) throw, which ends every remaining
                        // scan and skips SkrParameter.
                        listOriginalSachkonten = File.ReadAllLines(faListMandantenstamm_glaccounts_fuerSachkontenStellen[0], encoding).ToList();

                        #region Bankkonto

                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            // The first row whose name starts with the prefix wins, and later
                            // matches are ignored. Converting through Int64 drops leading zeros,
                            // so "001200" becomes "1200". A non-numeric account in a matching row
                            // throws, which ends the whole scan in the empty catch below.
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                AltKonto_Scan_Bank = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Bank = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Bank));
                                break;
                            }
                        }

                        #endregion

                        #region Debitorensammelkonto

                        // Names are lower-cased before StartsWith, so capitalization in the file
                        // does not matter. StartsWith with a string argument compares using the
                        // current culture.
                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                AltKonto_Scan_Debitoren = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Debitoren = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Debitoren));
                                break;
                            }
                        }

                        #endregion

                        #region Geldtransitkonto

                        // Each scan walks the list from the top again and splits every row it
                        // visits. The seven scans do not depend on each other's results.
                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                AltKonto_Scan_Geldtransit = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Geldtransit = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Geldtransit));
                                break;
                            }
                        }

                        #endregion

                        #region Kassenkonto

                        // Prefix matching also accepts longer names: any name beginning with
                        // "kasse" matches, and the first such row in file order is taken.
                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                AltKonto_Scan_Kasse = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Kasse = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Kasse));
                                break;
                            }
                        }

                        #endregion

                        #region EDV-Konto

                        // As in the other scans, a matching row with a non-numeric account throws
                        // out of all the scans. SkrParameter is then not called at all, and the
                        // later scans do not run.
                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                AltKonto_Scan_Ebv = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Ebv = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Ebv));
                                break;
                            }
                        }

                        #endregion

                        #region SV-Konto

                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            // The prefix contains an umlaut, so it only matches if the file was
                            // decoded with the right encoding (UTF-8 by default).
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                AltKonto_Scan_Sachkonten = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Sachkonten = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Sachkonten));
                                break;
                            }
                        }

                        #endregion

                        #region Kreditorensammelkonto

                        // The creditor collective account is the last scan. SkrParameter receives
                        // the collected values only if every scan completes without an exception.
                        for (int i = 0; i < listOriginalSachkonten.Count; i++)
                        {
                            if (listOriginalSachkonten[i].Split(';').ElementAt(index_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                AltKonto_Scan_Kreditoren = listOriginalSachkonten[i].Split(';').ElementAt(index_Konto).Replace("\"", string.Empty);
                                AltKonto_Scan_Kreditoren = Convert.ToString(Convert.ToInt64(AltKonto_Scan_Kreditoren));
                                break;
                            }
                        }

                        #endregion

                        // Any prefix that was never found is passed on as an empty string.
                        lmdt.SkrParameter(lmdt, AltKonto_Scan_Bank, AltKonto_Scan_Debitoren, AltKonto_Scan_Geldtransit, AltKonto_Scan_Kasse, AltKonto_Scan_Ebv, AltKonto_Scan_Sachkonten, AltKonto_Scan_Kreditoren);
                        // The length counts as "ermittelt" only if SkrParameter set
                        // LaengeSachkonten.
                        if (!string.IsNullOrEmpty(lmdt.LaengeSachkonten))
                        {
                            lmdt.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    #region Personenkonten

                    List<string> faListMandantenstamm_balancesaccountsreceivable = new List<string>();
                    List<string> listOriginalDebitoren = new List<string>();

                    List<string> faListMandantenstamm_balancesaccountspayable = new List<string>();
                    List<string> listOriginalKreditoren = new List<string>();

                    //Debitoren
                    faListMandantenstamm_balancesaccountsreceivable = Directory.EnumerateFiles(PathZeitraum, "balancesaccountsreceivable.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    // Only the first receivables file found is read, even if subfolders hold more.
                    // The same holds for payables below.
                    if (faListMandantenstamm_balancesaccountsreceivable.Count > 0)
                    {
                        // Every line of the receivables balance list is measured, including a
                        // header line if the file has one.
                        listOriginalDebitoren = File.ReadAllLines(faListMandantenstamm_balancesaccountsreceivable.FirstOrDefault(), encoding).ToList();
                        for (int i = 0; i < listOriginalDebitoren.Count; i++)
                        {

                            // The length is taken from column 1 with quotes removed. For example,
                            // "\"10001\"" counts as 5. Receivable lengths go into both the Pe and
                            // De lists.
                            tempListPeKontoLaenge.Add(Convert.ToInt32(listOriginalDebitoren[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                            tempListDeKontoLaenge.Add(Convert.ToInt32(listOriginalDebitoren[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                        }
                    }
                    faListMandantenstamm_balancesaccountsreceivable.Clear();

                    //Kreditoren
                    faListMandantenstamm_balancesaccountspayable = Directory.EnumerateFiles(PathZeitraum, "balancesaccountspayable.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (faListMandantenstamm_balancesaccountspayable.Count > 0)
                    {
                        // A payables line with fewer than two fields throws here. The empty catch
                        // then skips Personen_Laengen and the early return below.
                        listOriginalKreditoren = File.ReadAllLines(faListMandantenstamm_balancesaccountspayable.FirstOrDefault(), encoding).ToList();
                        for (int i = 0; i < listOriginalKreditoren.Count; i++)
                        {
                            // Payable lengths go into both the Kr and Pe lists, so the Pe list
                            // holds the lengths from both files.
                            tempListKrKontoLaenge.Add(Convert.ToInt32(listOriginalKreditoren[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                            tempListPeKontoLaenge.Add(Convert.ToInt32(listOriginalKreditoren[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                        }
                    }

                    lmdt.Personen_Laengen(lmdt, tempListDeKontoLaenge, tempListKrKontoLaenge, tempListPeKontoLaenge);
                    // If Personen_Laengen rejects the lengths, the client is returned with an
                    // empty number. The saved-client file further down is then not applied.
                    if (lmdt.Result == false)
                    {
                        lmdt.Mandantennummer = string.Empty;
                        ListeMandantenstamm.Add(lmdt);

                        return ListeMandantenstamm;
                    }
                    // Art_Laenge_Personenkonten is only set when Personen_Laengen produced a
                    // length. Otherwise it keeps whatever value it already had.
                    if (!string.IsNullOrEmpty(lmdt.LaengePersonenkonten))
                    {
                        lmdt.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    faListMandantenstamm_balancesaccountspayable.Clear();
                    tempListKrKontoLaenge.Clear();
                    tempListPeKontoLaenge.Clear();
                    tempListDeKontoLaenge.Clear();
                    faListMandantenstamm_glaccounts_fuerSachkontenStellen.Clear();
                    listOriginalSachkonten.Clear();
                    listOriginalDebitoren.Clear();
                    listOriginalKreditoren.Clear();

                    #endregion
                }
                catch (Exception)
                {
                }
                #endregion
            }

            // If a stored dtb_mandant2.csv exists anywhere under the path, it is applied to lmdt
            // after detection, in both the manual and the automatic case.
            List<string> faListMandantenstamm_gespeichert = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (faListMandantenstamm_gespeichert.Count > 0)
            {
                // The full list of found paths is handed over, and MandantenstammGespeichert
                // decides which one is applied. On the manual error path, this runs only when
                // ErrorResult did not return OK.
                lmdt.MandantenstammGespeichert(lmdt, faListMandantenstamm_gespeichert);
            }

            ListeMandantenstamm.Add(lmdt);
            return ListeMandantenstamm;
        }
        
        /// <summary>
        /// Reads the CSV files of the export folder according to the selected options and fills the
        /// import object with master data, balances and bookings.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren
                                , Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo faListFileInfo = null;

            // Each list starts empty. A file path is stored before its read, so if the read fails,
            // the processing step still runs, but with an empty list.
            List<string> listOriginalBuchungenFinance = new List<string>();
            List<string> listOriginalSaldenlisteSachkonten = new List<string>();
            List<string> listOriginalSaldenlisteDebitoren = new List<string>();
            List<string> listOriginalSaldenlisteKreditoren = new List<string>();
            List<string> listOriginalAdressen = new List<string>();

            string fileNameInhalt = string.Empty;
            // These path strings act as flags: non-empty means the file was found and its option
            // was on. The processing steps below test only these strings.
            string fileNameContent_Saldenlisten_Sachkonten = string.Empty;
            string fileNameContent_Saldenlisten_Debitoren = string.Empty;
            string fileNameContent_Saldenlisten_Kreditoren = string.Empty;
            string fileNameContent_Buchungen_Finance = string.Empty;

            // All CSV files under the import path are scanned. If a name occurs in several
            // subfolders, the last one enumerated replaces the earlier content.
            List<string> OriginalFibuInhalt = Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            foreach (var Datei in OriginalFibuInhalt)
            {
                faListFileInfo = new FileInfo(Datei);
                // Names are lower-cased and compared with Equals, so only exact names match here,
                // unlike the Contains test in CanConvert. A renamed copy such as
                // fintransactions_old.csv is ignored by this loop.
                string Name = faListFileInfo.Name.ToLower();

                #region Adressen, Saldenlisten, Buchungen

                // accounts.csv is read only when debtors or creditors are selected. It supplies
                // the address columns matched in Debitoren and Kreditoren.
                if (Name.Equals("accounts.csv"))
                {
                    //Adressenquelle für Debitoren & Kreditoren
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        fileNameInhalt = faListFileInfo.FullName;
                        try
                        {
                            listOriginalAdressen = File.ReadAllLines(fileNameInhalt, encoding).ToList();
                        }
                        catch (Exception e)
                        {
                            // A read error only shows a message, and the loop goes on. Debtors and
                            // creditors are then built without address data.
                            MessageBox.Show(e.Message, "Hinweis Import Adressdaten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }


                    }
                }

                #region Saldenliste Sachkonten
                else if (faListFileInfo.Name.ToLower().Equals("balancesglaccounts.csv"))
                {
                    // Balance files are kept only when faktoren.Chk_Saldenlisten is set. The
                    // ledger master accounts are also built from this file, so turning the option
                    // off drops them too.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        fileNameContent_Saldenlisten_Sachkonten = faListFileInfo.FullName;
                        try
                        {
                            listOriginalSaldenlisteSachkonten = File.ReadAllLines(fileNameContent_Saldenlisten_Sachkonten, encoding).ToList();
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Hinweis Import Saldenliste Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                        

                    }
                }
                #endregion

                #region Saldenliste Debitoren
                else if (faListFileInfo.Name.ToLower().Equals("balancesaccountsreceivable.csv"))
                {
                    // If several receivables files exist in subfolders, each one is read in turn,
                    // and the list ends up holding only the lines of the last one.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        fileNameContent_Saldenlisten_Debitoren = faListFileInfo.FullName;
                        try
                        {
                            listOriginalSaldenlisteDebitoren = File.ReadAllLines(fileNameContent_Saldenlisten_Debitoren, encoding).ToList();
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Hinweis Import Saldenliste Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
                #endregion

                #region Saldenliste Kreditoren
                else if (faListFileInfo.Name.ToLower().Equals("balancesaccountspayable.csv"))
                {
                    // Payables follow the same rule: the last file found wins, and nothing is kept
                    // while Chk_Saldenlisten is off.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        fileNameContent_Saldenlisten_Kreditoren = faListFileInfo.FullName;
                        try
                        {
                            listOriginalSaldenlisteKreditoren = File.ReadAllLines(fileNameContent_Saldenlisten_Kreditoren, encoding).ToList();
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Hinweis Import Saldenliste Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
                #endregion

                #region Buchung Finance
                else if (faListFileInfo.Name.ToLower().Equals("fintransactions.csv") && faktoren.Chk_Buchungen)
                {

                    // Unlike the other branches, the option is part of the else-if condition. With
                    // Chk_Buchungen off, the file falls through every branch and is ignored.
                    fileNameContent_Buchungen_Finance = faListFileInfo.FullName;
                    try
                    {
                        listOriginalBuchungenFinance = File.ReadAllLines(fileNameContent_Buchungen_Finance, encoding).ToList();
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message, "Hinweis Import Buchungen Finance", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }

                }
                #endregion

                #endregion
            }

            #region Sachkonten
            // Ledger accounts are built from the balance list, not from glaccounts.csv. An account
            // without a balance-list row is therefore not imported.
            if (!string.IsNullOrEmpty(fileNameContent_Saldenlisten_Sachkonten))
            {
                // Master data must be built before the balances, because both append to the import
                // object in this order.
                Sachkonten(listOriginalSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                SaldenlisteSachkonten(listOriginalSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Debitoren
            // The address lines come from accounts.csv. They are empty when that file was missing
            // or neither person option was set, and the address match then finds nothing.
            if (!string.IsNullOrEmpty(fileNameContent_Saldenlisten_Debitoren))
            {
                Debitoren(listOriginalSaldenlisteDebitoren, listOriginalAdressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                SaldenlisteDebitoren(listOriginalSaldenlisteDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Kreditoren
            if (!string.IsNullOrEmpty(fileNameContent_Saldenlisten_Kreditoren))
            {
                Kreditoren(listOriginalSaldenlisteKreditoren, listOriginalAdressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                SaldenlisteKreditoren(listOriginalSaldenlisteKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Buchung
            // Mode 0 imports the journal entries. Mode 1 replaces them with bookings derived from
            // the balance lists. Any other value imports no bookings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Mode 0 needs the journal file. If it was not found, or Chk_Buchungen was off, no
                // bookings are produced.
                if (!string.IsNullOrEmpty(fileNameContent_Buchungen_Finance))
                {
                    BuchungenFinance(listOriginalBuchungenFinance, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Mode 1 depends only on the balance files, so it yields bookings only when
                // Chk_Saldenlisten was set. The three kinds of balance list are processed
                // independently.
                if (!string.IsNullOrEmpty(fileNameContent_Saldenlisten_Sachkonten))
                {
                    Buchungen_SaldenlisteSachkonten(listOriginalSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(fileNameContent_Saldenlisten_Debitoren))
                {
                    Buchungen_SaldenlisteDebitoren(listOriginalSaldenlisteDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(fileNameContent_Saldenlisten_Kreditoren))
                {
                    Buchungen_SaldenlisteKreditoren(listOriginalSaldenlisteKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            #endregion
        }

        #region private Methode

        /// <summary>
        /// Builds ledger master accounts, and any sub-accounts, from the ledger balance list.
        /// Column 1 holds the account and column 2 the name.
        /// </summary>
        private void Sachkonten(List<string> listeOriginalSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Einlesen

            // Each line gets a new Sachkonto and a new Unterkonto, so no sub-account data carries
            // over from one line to the next.
            for (int i = 0; i < listeOriginalSachkonten.Count; i++)
            {
                var stamm_Sachkonto = new Sachkonto();
                var stamm_Unterkonto = new Unterkonto();

                string[] Info;

                try
                {
                    // Each line is parsed first with quote handling. A line with unbalanced quotes
                    // makes ReadFields throw, and it is parsed again below with quotes treated as
                    // plain text.
                    StringReader reader1 = new StringReader(listeOriginalSachkonten[i]);
                    {
                        // TextFieldParser over a StringReader reads exactly one record from this
                        // line. With quotes enabled, a ";" inside a quoted name stays part of that
                        // field.
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader1);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        Info = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader1.Dispose();
                    reader1 = null;
                }

                catch (Exception)
                {

                    // This fallback is outside the row try below. If the second parse also throws,
                    // the exception leaves Sachkonten and DatenEinlesen.
                    StringReader reader2 = new StringReader(listeOriginalSachkonten[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader2);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        // Without quote handling, the quote characters stay in the values, which
                        // is why every field below has its quotes removed.
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        Info = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader2.Dispose();
                    reader2 = null;
                }


                try
                {
                    // Master records are dated at the start of the fiscal year, while the balance
                    // records built later are dated at its end.
                    stamm_Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm_Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // If column 1 is missing, the resulting IndexOutOfRangeException goes to the
                    // row error handler below.
                    stamm_Sachkonto.AltKonto = Info[1].Replace("\"", "");

                    double eintest;
                    // TryParse uses the current culture. For example, "007000" becomes "7000".
                    if (double.TryParse(stamm_Sachkonto.AltKonto, out eintest))
                    {
                        //um eventuelle fuehrende Nullen (007000 in 7000) zu entfernen
                        stamm_Sachkonto.AltKonto = eintest.ToString();
                    }

                    stamm_Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stamm_Sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    double eintest1;
                    // A converted number that is not numeric is rejected. Without a chart change
                    // it goes to the notice list; with a chart change it is dropped silently.
                    if (!double.TryParse(stamm_Sachkonto.KONTO, out eintest1))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stamm_Sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stamm_Sachkonto);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    // Short and long name both come from column 2. A missing column throws into
                    // the row error handler.
                    stamm_Sachkonto.KURZBEZ = Info[2].Replace("\"", "");
                    stamm_Sachkonto.BEZEICHNUNG = Info[2].Replace("\"", "");

                    //Kontonummern, die erweitert werden, bekommen einen Punkt in der Kontonummer angehängt
                    var splitter = stamm_Sachkonto.KONTO.Split('.');
                    // An extended number such as "4711.01" becomes account 4711 with sub-account
                    // "01". The main account's names are then cleared, because the name is carried
                    // by the sub-account.
                    if (splitter.Length > 1)
                    {
                        stamm_Sachkonto.KONTO = splitter[0];

                        //erweiterte Kontonummern als Unterkonto auch beschreiben
                        var zeroSachKonto = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                        // The client number converted just above must be numeric, or the row goes
                        // to the error handler. The sub-account receives the name before the main
                        // account's names are cleared, so the order of these lines matters.
                        stamm_Unterkonto.UnterkontoSachkontoErmitteln(zeroSachKonto, faktoren.Wj_Beginn, splitter[1], stamm_Sachkonto.BEZEICHNUNG, splitter[0]);
                        stamm_Sachkonto.KURZBEZ = "";
                        stamm_Sachkonto.BEZEICHNUNG = "";
                    }

                    double eintest2;
                    if (double.TryParse(stamm_Sachkonto.KONTO, out eintest2))
                    {
                        // Extension runs after the split, so it works on the main account only.
                        stamm_Sachkonto.Sachkonto_Nummern_Erweitern(stamm_Sachkonto, faktoren);
                    }

                    // TypKonto "S" marks ledger master records. The person builders leave TypKonto
                    // unset, while the balance records use "D" and "K".
                    stamm_Sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stamm_Sachkonto);
                    // A sub-account is kept only if UnterkontoSachkontoErmitteln marked it as
                    // "UK".
                    if (stamm_Unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stamm_Unterkonto);
                    }
                }
                catch (Exception es)
                {
                    // If the user confirms the row error, the row is skipped. Otherwise the import
                    // stops, and the sorting step is not reached.
                    if (stamm_Sachkonto.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }
            #endregion
            #region Sortierung
            try
            {
                // Sorting is numeric. A non-numeric KONTO throws, shows a message, and leaves the
                // list unsorted.
                var query = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(sachkonto => Convert.ToInt64(sachkonto.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = query.ToList();

                thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

                // Sub-accounts are sorted in the same try. An exception in the ledger sort above
                // therefore also leaves them unsorted.
                var sachkontenStamm = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(sachkonto => Convert.ToInt64(sachkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = sachkontenStamm.ToList();
            }
            catch (Exception ef)
            {
                MessageBox.Show(ef.Message, "Hinweis Sortieren Sachkonten");
            }
            #endregion
        }

        /// <summary>
        /// Builds debtor master accounts from the receivables balance list and adds address data
        /// from accounts.csv where the account matches.
        /// </summary>
        private void Debitoren(List<string> listeOriginalDebitoren, List<string> listeOriginalAdressen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Einlesen

            for (int i = 0; i < listeOriginalDebitoren.Count; i++)
            {
                // A fresh Personenkonto is used for each line. The range check and the address
                // lookup below both use its KONTO after conversion and widening.
                var stamm_Debitoren = new Personenkonto();

                string[] debbuchList;

                try
                {
                    // Same two-pass parse as in Sachkonten. A second failure leaves this method
                    // and DatenEinlesen with the exception.
                    StringReader reader1 = new StringReader(listeOriginalDebitoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader1);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        debbuchList = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader1.Dispose();
                    reader1 = null;
                }

                catch (Exception)
                {
                    StringReader reader2 = new StringReader(listeOriginalDebitoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader2);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        debbuchList = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader2.Dispose();
                    reader2 = null;
                }

                try
                {
                    stamm_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm_Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    stamm_Debitoren.AltKonto = debbuchList[1].Replace("\"", "");

                    double eintestAltKonto;
                    if (double.TryParse(stamm_Debitoren.AltKonto, out eintestAltKonto))
                    {
                        //um eventuelle fuehrende Nullen zu entfernen
                        stamm_Debitoren.AltKonto = eintestAltKonto.ToString();
                    }

                    // Person accounts go through the person converter. The leading zeros were
                    // removed just before only if TryParse accepted the text.
                    stamm_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_Debitoren.AltKonto, faktoren.KrWechselAktiv);


                    double eintestNeuKonto;
                    if (!double.TryParse(stamm_Debitoren.KONTO, out eintestNeuKonto))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stamm_Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Debitoren);

                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    // Person accounts are widened by the multiplier. For example, 10001 × 10 =
                    // 100010. A multiplier of 1 or less leaves the number unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        // Convert.ToInt64 accepts only whole numbers, so a KONTO with a decimal
                        // part or letters goes to the row error handler.
                        stamm_Debitoren.KONTO = Convert.ToString(Convert.ToInt64(stamm_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The final number must lie within the new debtor range. On OK the account is
                    // listed as a notice and skipped; otherwise the whole debtor import stops.
                    if (Convert.ToInt64(stamm_Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stamm_Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // Error_Multiplizieren returns a DialogResult that is compared directly
                        // with OK, unlike ErrorResult below, whose result is compared as text.
                        if (stamm_Debitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Debitoren);
                            continue;
                        }

                        // Returning here also skips the sort, so the debtors already added stay in
                        // file order.
                        return;
                    }

                    stamm_Debitoren.BEZEICHNUNG = debbuchList[2].Replace("\"", "");
                    stamm_Debitoren.KURZBEZ = debbuchList[2].Replace("\"", "");

                    //wenn vorhanden, Adressinfos
                    for (int adr = 0; adr < listeOriginalAdressen.Count; adr++)
                    {
                        // The comparison is against the converted and multiplied number as text,
                        // with quotes removed from column 0, so the address file must already use
                        // the new numbering.
                        if (stamm_Debitoren.KONTO == listeOriginalAdressen[adr].Split(';').ElementAt(0).Replace("\"", ""))
                        {
                            // These column positions assume that no field before them contains a
                            // semicolon, because the address line is split without quote handling.
                            stamm_Debitoren.PLZ = listeOriginalAdressen[adr].Split(';').ElementAt(7).Replace("\"", "");
                            stamm_Debitoren.ORT = listeOriginalAdressen[adr].Split(';').ElementAt(8).Replace("\"", "");
                            // The street is column 4, a space, then columns 5 and 6 joined
                            // together. For example, "Main", "12", "a" gives "Main 12a".
                            stamm_Debitoren.STRASSE = (listeOriginalAdressen[adr].Split(';').ElementAt(4) + " " + listeOriginalAdressen[adr].Split(';').ElementAt(5) + listeOriginalAdressen[adr].Split(';').ElementAt(6)).Replace("\"", "");
                            // Every "DE" inside the country field is shortened to "D". LandIsoCode
                            // keeps the unchanged value.
                            stamm_Debitoren.LAND = listeOriginalAdressen[adr].Split(';').ElementAt(9).Replace("DE", "D").Replace("\"", "");
                            stamm_Debitoren.LandIsoCode = listeOriginalAdressen[adr].Split(';').ElementAt(9).Replace("\"", "");
                            stamm_Debitoren.Landname = listeOriginalAdressen[adr].Split(';').ElementAt(10).Replace("\"", "");
                            stamm_Debitoren.EMAIL = listeOriginalAdressen[adr].Split(';').ElementAt(13).Replace("\"", "");
                            stamm_Debitoren.TELEFON1 = listeOriginalAdressen[adr].Split(';').ElementAt(16).Replace("\"", "");
                            stamm_Debitoren.TELEFAX = listeOriginalAdressen[adr].Split(';').ElementAt(15).Replace("\"", "");
                            stamm_Debitoren.BEZEICHNUNG2 = listeOriginalAdressen[adr].Split(';').ElementAt(25).Replace("\"", "");
                            stamm_Debitoren.USTID = listeOriginalAdressen[adr].Split(';').ElementAt(39).Replace("\"", "");
                            // Columns up to 47 are read, so an address row with fewer than 48
                            // fields throws. The debtor is then handled by the row error handler
                            // instead of being added.
                            stamm_Debitoren.AdressGueltigVon = listeOriginalAdressen[adr].Split(';').ElementAt(47).Replace("\"", "");
                            // The first address row with this number is used, and later duplicates
                            // are ignored.
                            break;
                        }
                    }



                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stamm_Debitoren);
                }
                catch (Exception ep)
                {
                    if (stamm_Debitoren.ErrorResult(ep, i).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            #endregion

            #region Sortierung
            // Only the debtor list is sorted. A non-numeric KONTO shows a message and leaves the
            // order unchanged.
            try
            {
                var query = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(debitoren => Convert.ToInt64(debitoren.KONTO));
                thirdPartyProvidersImport.ListeStammDebitoren = query.ToList();

            }
            catch (Exception ep)
            {
                MessageBox.Show(ep.Message, "Hinweis Sortieren Debitoren");
            }
            #endregion
        }

        /// <summary>
        /// Builds creditor master accounts in the same way as Debitoren, using the creditor range
        /// and the payables balance list.
        /// </summary>
        private void Kreditoren(List<string> listeOriginalKreditoren, List<string> listeOriginalAdressen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Einlesen

            // Mirrors Debitoren line for line. Only the error label, the range limits and the
            // target list differ.
            for (int i = 0; i < listeOriginalKreditoren.Count; i++)
            {
                var stamm_Kreditoren = new Personenkonto();

                string[] krebuchList;

                try
                {
                    StringReader reader1 = new StringReader(listeOriginalKreditoren[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader1);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        krebuchList = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader1.Dispose();
                    reader1 = null;
                }

                catch (Exception)
                {
                    StringReader reader2 = new StringReader(listeOriginalKreditoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader2);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        krebuchList = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader2.Dispose();
                    reader2 = null;
                }

                try
                {
                    stamm_Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm_Kreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    stamm_Kreditoren.AltKonto = krebuchList[1].Replace("\"", "");

                    double eintestAltKonto;
                    if (double.TryParse(stamm_Kreditoren.AltKonto, out eintestAltKonto))
                    {
                        //um eventuelle fuehrende Nullen zu entfernen
                        stamm_Kreditoren.AltKonto = eintestAltKonto.ToString();
                    }

                    stamm_Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_Kreditoren.AltKonto, faktoren.KrWechselAktiv);

                    double eintestNeuKonto;
                    if (!double.TryParse(stamm_Kreditoren.KONTO, out eintestNeuKonto))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stamm_Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Kreditoren);

                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    // Same widening as for debtors: with multiplier 10, old number 70001 becomes
                    // 700010.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        stamm_Kreditoren.KONTO = Convert.ToString(Convert.ToInt64(stamm_Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The final number must lie within the new creditor range. On OK the account
                    // is listed as a notice and skipped; otherwise the creditor import stops.
                    if (Convert.ToInt64(stamm_Kreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stamm_Kreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        // On OK, the creditor is listed under person notices without the Abgelehnt
                        // flag, unlike the non-numeric case above.
                        if (stamm_Kreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Kreditoren);
                            continue;
                        }

                        // Declining stops the creditor import before sorting, so the creditors
                        // already added stay in file order.
                        return;
                    }

                    stamm_Kreditoren.BEZEICHNUNG = krebuchList[2].Replace("\"", "");
                    stamm_Kreditoren.KURZBEZ = krebuchList[2].Replace("\"", "");

                    //wenn vorhanden, Adressinfos
                    for (int adr = 0; adr < listeOriginalAdressen.Count; adr++)
                    {
                        // The comparison is against the converted and multiplied number, as for
                        // debtors.
                        if (stamm_Kreditoren.KONTO == listeOriginalAdressen[adr].Split(';').ElementAt(0).Replace("\"", ""))
                        {
                            stamm_Kreditoren.PLZ = listeOriginalAdressen[adr].Split(';').ElementAt(7).Replace("\"", "");
                            stamm_Kreditoren.ORT = listeOriginalAdressen[adr].Split(';').ElementAt(8).Replace("\"", "");
                            stamm_Kreditoren.STRASSE = (listeOriginalAdressen[adr].Split(';').ElementAt(4) + " " + listeOriginalAdressen[adr].Split(';').ElementAt(5) + listeOriginalAdressen[adr].Split(';').ElementAt(6)).Replace("\"", "");
                            stamm_Kreditoren.LAND = listeOriginalAdressen[adr].Split(';').ElementAt(9).Replace("DE", "D").Replace("\"", "");
                            stamm_Kreditoren.LandIsoCode = listeOriginalAdressen[adr].Split(';').ElementAt(9).Replace("\"", "");
                            stamm_Kreditoren.Landname = listeOriginalAdressen[adr].Split(';').ElementAt(10).Replace("\"", "");
                            stamm_Kreditoren.EMAIL = listeOriginalAdressen[adr].Split(';').ElementAt(13).Replace("\"", "");
                            stamm_Kreditoren.TELEFON1 = listeOriginalAdressen[adr].Split(';').ElementAt(16).Replace("\"", "");
                            stamm_Kreditoren.TELEFAX = listeOriginalAdressen[adr].Split(';').ElementAt(15).Replace("\"", "");
                            stamm_Kreditoren.BEZEICHNUNG2 = listeOriginalAdressen[adr].Split(';').ElementAt(25).Replace("\"", "");
                            stamm_Kreditoren.USTID = listeOriginalAdressen[adr].Split(';').ElementAt(39).Replace("\"", "");
                            stamm_Kreditoren.AdressGueltigVon = listeOriginalAdressen[adr].Split(';').ElementAt(47).Replace("\"", "");
                            break;
                        }
                    }



                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stamm_Kreditoren);


                }
                catch (Exception ep)
                {
                    if (stamm_Kreditoren.ErrorResult(ep, i).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            #endregion

            #region Sortierung
            try
            {
                var query = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(kreditoren => Convert.ToInt64(kreditoren.KONTO));
                thirdPartyProvidersImport.ListeStammKreditoren = query.ToList();

            }
            catch (Exception ep)
            {
                MessageBox.Show(ep.Message, "Hinweis Sortieren Kreditoren");
            }
            #endregion
        }

        /// <summary>
        /// Turns each row of fintransactions.csv into a booking against the clearing account. All
        /// amounts are parsed with an invariant dot decimal separator.
        /// </summary>
        private void BuchungenFinance(List<string> listeOriginalBuchungenFinance, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            #region einlesen
            // One reader variable is reused for both parse attempts of each line.
            StringReader reader;
            // en-US makes "1234.56" parse as 1234.56 regardless of the machine's culture.
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 0; i < listeOriginalBuchungenFinance.Count; i++)
            {
                var stamm_Buchung = new Buchung();

                var stamm_Unterkonto = new Unterkonto();

                string[] buchungenFibu;

                try
                {
                    reader = new StringReader(listeOriginalBuchungenFinance[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        buchungenFibu = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalBuchungenFinance[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        buchungenFibu = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {
                    stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 12 is read first because it decides both the skip below and the
                    // reversal booking at the end.
                    string bs = buchungenFibu[12].Replace("\"", "");
                    // Rows with value "120" in column 12 are never imported.
                    if (bs == "120")
                    {
                        continue;
                    }

                    // Column 18 is only used, together with column 12, to decide the reversal
                    // booking.
                    string sh = buchungenFibu[18].Replace("\"", "");
                    // Column 28 defaults to 0 when it is empty. Non-numeric text there throws into
                    // the row error handler before the account is read.
                    long currencyID = 0;
                    if (!string.IsNullOrEmpty(buchungenFibu[28].Replace("\"", "")))
                    {
                        currencyID = Convert.ToInt64(buchungenFibu[28].Replace("\"", ""));
                    }

                    // Column 23 holds the account. Int64 conversion drops leading zeros, and a
                    // non-numeric value throws into the row error handler.
                    stamm_Buchung.AltKonto = Convert.ToInt64(buchungenFibu[23].Replace("\"", "")).ToString();

                    double testDouble;
                    // AltKonto is already a whole-number string here, so for ordinary account
                    // numbers this parse gives the same text back.
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDouble))
                    {
                        stamm_Buchung.AltKonto = testDouble.ToString();
                    }


                    //skipKonten einlesen
                    bool anlaufkontoIdentifier = false;

                    double testDoubleBA;
                    // The numeric branch passes the Int64 form, so skip-account matching sees the
                    // number without leading zeros.
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDoubleBA))
                    {
                        anlaufkontoIdentifier = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stamm_Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        anlaufkontoIdentifier = kontenrahmen_Alt.SkipKonto_Check(stamm_Buchung.AltKonto);
                    }
                    // Accounts listed as skip accounts in the old chart produce no booking.
                    if (anlaufkontoIdentifier)
                    {
                        continue;
                    }

                    // Ermitteln_Konto works from the AltKonto set above and receives
                    // stamm_Unterkonto. Abgelehnt is read only after the zero check below.
                    stamm_Buchung.KONTO = stamm_Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stamm_Unterkonto).ToString();

                    // If no account was determined, the value of column 28 is used as the account
                    // when it is positive. If that value is 0 as well, the row is dropped.
                    if (Convert.ToInt64(stamm_Buchung.KONTO) == 0 && Convert.ToInt64(currencyID) == 0)
                    {
                        continue;
                    }
                    else
                    {
                        // Example: KONTO 0 and column 28 value 7 turn KONTO into "7". A KONTO
                        // other than 0 keeps its value, whatever column 28 holds.
                        if (Convert.ToInt64(stamm_Buchung.KONTO) == 0 && Convert.ToInt64(currencyID) > 0)
                        {
                            stamm_Buchung.KONTO = currencyID.ToString();
                        }
                    }

                    // Abgelehnt is tested after the column-28 fallback, so a rejected row is
                    // listed with the KONTO it ended up with.
                    if (stamm_Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stamm_Buchung);
                        continue;
                    }

                    // The old counter-account is emptied because the counter-account below comes
                    // from faktoren, not from the file.
                    stamm_Buchung.AltGegenkonto = string.Empty;
                    // Every journal row is booked against the single clearing account. The old
                    // counter-account is cleared.
                    stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    // The document date is column 8 as text. It must be a date the current culture
                    // can parse, or the row goes to the error handler.
                    stamm_Buchung.BELEGDATUM = buchungenFibu[8].Replace("\"", "");
                    // The document date is checked before it is copied into the posting date.
                    // Convert.ToDateTime and DateTime.Parse use the current culture.
                    stamm_Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(stamm_Buchung.BELEGDATUM), faktoren);
                    stamm_Buchung.BUCHUNGSDATUMTAG = stamm_Buchung.BELEGDATUM;
                    stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    // WjMonat takes the calendar month of the posting date directly: a March date
                    // gives 3.
                    stamm_Buchung.WjMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month;
                    stamm_Buchung.BELEGNR = buchungenFibu[1].Replace("\"", "");
                    // Column 7 becomes the booking text, with quotes and any ";" removed.
                    stamm_Buchung.BUCHUNGSTEXT = buchungenFibu[7].Replace("\"", "").Replace(";", "");

                    // Column 2 is the signed amount: "-50.25" gives -50.25. Under en-US a comma is
                    // read as a group separator, so "1,5" would give 15.
                    stamm_Buchung.BETRAG = Convert.ToDouble(buchungenFibu[2].Replace("\"", ""), MyCultureInfo);
                    // Zero amounts produce no booking.
                    if (stamm_Buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    //das Vorzeichen des Betrags bestimmt Soll/Haben
                    if (stamm_Buchung.BETRAG < 0)
                    {
                        // A negative amount goes to the credit side with its sign kept. For
                        // example, -50 gives BetragHaben = -50.
                        stamm_Buchung.BetragHaben = stamm_Buchung.BETRAG;
                    }
                    else
                    {
                        // Positive amounts go to BetragSoll, and the credit side is left
                        // untouched.
                        stamm_Buchung.BetragSoll = stamm_Buchung.BETRAG;
                    }

                    // Every "0." in free field 1 is removed, not only a leading one.
                    stamm_Buchung.BU_FREIESFELD1 = buchungenFibu[32].Replace("\"", "").Replace("0.", "");
                    // Free field 2 takes column 31 as it is, apart from the quotes.
                    stamm_Buchung.BU_FREIESFELD2 = buchungenFibu[31].Replace("\"", "");

                    // The account type is classified from the old account times the person
                    // multiplier against the new debtor and creditor ranges. Anything outside both
                    // ranges counts as a ledger account.
                    if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                        && Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // Example: with multiplier 10 and a debtor range from 100000 to 699990,
                        // old account 10001 gives 100010 and type D.
                        stamm_Buchung.TypKonto = "D";
                    }
                    else if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren
                       && Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        // The debtor test comes first, so if the two ranges overlap, an account
                        // that lies in both is typed D.
                        stamm_Buchung.TypKonto = "K";
                    }
                    else
                    {
                        stamm_Buchung.TypKonto = "S";
                    }

                    // KontenblattGegenkonto gets the clearing account as a number and the signed
                    // amount. It runs before the booking is added and before any reversal is built
                    // from it.
                    stamm_Buchung.KontenblattGegenkonto(Convert.ToInt64(stamm_Buchung.GEGENKONTO), Convert.ToDouble(stamm_Buchung.BETRAG), faktoren);

                    thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    // Rows with 90 in column 12 and 2 in column 18 get a second booking with the
                    // negated amount, added right after the original.
                    if (bs == "90" && sh == "2")
                    {
                        Umkehrbuchung(stamm_Buchung, thirdPartyProvidersImport);
                    }

                }
                catch (Exception es)
                {
                    if (stamm_Buchung.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    // When the user does not confirm a row error, the loop ends. Bookings already
                    // added stay in the list.
                    break;
                }
            }

            #endregion
        }
        /// <summary>
        /// Adds a copy of the booking with the sign of the amount reversed. For example, 100
        /// becomes -100.
        /// </summary>
        private void Umkehrbuchung(Buchung buchungNeu, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Only BETRAG is changed after construction from the original booking. BetragSoll and
            // BetragHaben are not touched here.
            Buchung buchungUmgekehrt = new Buchung(buchungNeu);
            buchungUmgekehrt.BETRAG = buchungUmgekehrt.BETRAG * -1;

            // BuchungenFinance calls this right after adding the original, so the reversal sits
            // directly behind it in ListeBuchung.
            thirdPartyProvidersImport.ListeBuchung.Add(buchungUmgekehrt);
        }
        /// <summary>
        /// Derives bookings from the ledger balance list: an opening booking from column 7, plus
        /// debit and credit carry-forward bookings from columns 8 and 9.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(List<string> listeOriginalSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region einlesen
            StringReader reader;
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count; i++)
            {
                var saldenSachkonto = new Saldo();
                var stamm_Buchung = new Buchung();

                var stamm_Unterkonto = new Unterkonto();
                // The booking circle is always 0 for these bookings.
                int Buchungskreis = 0;
                // One row can yield up to three bookings: opening, debit movement and credit
                // movement. Each starts from a new Buchung, so the converted account fields are
                // carried over through these variables.
                string alterAltKonto = string.Empty;
                string alterKonto = string.Empty;
                string alterUKonto = string.Empty;

                string[] saldenlisteSachkonten;

                try
                {
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteSachkonten = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteSachkonten = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {

                    stamm_Buchung.AltKonto = saldenlisteSachkonten[1].Replace("\"", string.Empty);

                    double testDouble2alt;
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDouble2alt))
                    {
                        stamm_Buchung.AltKonto = testDouble2alt.ToString();
                    }


                    //skipKonten einlesen
                    bool skip_konto_ausbelendet = false;

                    double testDoubleSk2;
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDoubleSk2))
                    {
                        skip_konto_ausbelendet = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stamm_Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip_konto_ausbelendet = kontenrahmen_Alt.SkipKonto_Check(stamm_Buchung.AltKonto);
                    }
                    if (skip_konto_ausbelendet)
                    {
                        continue;
                    }


                    // The Eindeutig variant for ledger accounts is used here, while
                    // BuchungenFinance uses Ermitteln_Konto. Abgelehnt is read directly after this
                    // call.
                    stamm_Buchung.KONTO = stamm_Buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, stamm_Unterkonto).ToString();


                    if (stamm_Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stamm_Buchung);
                        continue;
                    }
                    else
                    {
                        //Kontofelder in temporaere Variablen merken
                        alterAltKonto = stamm_Buchung.AltKonto;
                        alterKonto = stamm_Buchung.KONTO;
                        alterUKonto = stamm_Buchung.UKONTO_KONTO;
                    }

                    //Saldenvortragskonten werden nicht gebucht
                    if (stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    // A non-numeric column 7 throws before any booking of this row is added. A
                    // non-numeric column 8 or 9 throws after the earlier bookings of the same row
                    // were already added.
                    saldenSachkonto.EbSaldo = Convert.ToDouble(saldenlisteSachkonten[7].Replace("\"", ""), MyCultureInfo);//EB-Vortrag (7)
                    if (saldenSachkonto.EbSaldo != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        // Opening bookings get BUCHUNGSSL "7" and movement bookings get "4".
                        // Buchungskreis is 0 for all of them.
                        stamm_Buchung.BUCHUNGSSL = "7";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        // The counter-account is chosen by range. First the old account times the
                        // ledger multiplier up to the ledger limit gives ledger carry-forward;
                        // then the debtor range gives debtor carry-forward; everything else gives
                        // creditor carry-forward.
                        if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Example: with Multiplikator_Sachkonten 10 and Neu_Skr_Bis_Sachkonten
                            // 99999, old account 1200 gives 12000, which selects the ledger
                            // carry-forward account. A non-numeric AltKonto throws here into the
                            // row handler.
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                              && Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            // Everything that fails both tests, including an account above the
                            // creditor range, gets the creditor carry-forward account.
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        // The opening balance keeps its sign. Unlike SaldenlisteSachkonten, no
                        // split into debit and credit happens here.
                        stamm_Buchung.BETRAG = saldenSachkonto.EbSaldo;
                        // Opening balances are always posted in fiscal month 1.
                        stamm_Buchung.WjMonat = 1;
                        // BuchungsMonat maps the fiscal month to a date. The date is written with
                        // the current culture's short pattern and parsed back with the same
                        // culture on the next lines.
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        // The document number is the account and the fiscal month. For example,
                        // account 1200 in month 1 gives "1200_1".
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    }

                    saldenSachkonto.JvkzSoll = Convert.ToDouble(saldenlisteSachkonten[8].Replace("\"", ""), MyCultureInfo);//JVKZ-Soll (8)
                    if (saldenSachkonto.JvkzSoll != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "4";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        // Monthly carry-forwards are booked against the clearing account, not a
                        // carry-forward account.
                        stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        stamm_Buchung.BETRAG = saldenSachkonto.JvkzSoll;
                        // The month comes from Saldo_LetzterMonat_WjMonat, which is called with
                        // the WjMonat of the fresh booking, not the 1 of the opening booking.
                        stamm_Buchung.WjMonat = saldenSachkonto.Saldo_LetzterMonat_WjMonat(stamm_Buchung.WjMonat, faktoren);
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        // Debit and credit movements of one account get the same document number
                        // whenever both calls return the same month.
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    }
                    saldenSachkonto.JvkZHaben = Convert.ToDouble(saldenlisteSachkonten[9].Replace("\"", ""), MyCultureInfo);//JVKZ-Haben (9)
                    if (saldenSachkonto.JvkZHaben != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "4";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // Credit movements are booked with a negative sign. For example, a credit
                        // of 250 gives BETRAG -250.
                        stamm_Buchung.BETRAG = saldenSachkonto.JvkZHaben * -1;
                        stamm_Buchung.WjMonat = saldenSachkonto.Saldo_LetzterMonat_WjMonat(stamm_Buchung.WjMonat, faktoren);
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);
                    }

                }
                catch (Exception es)
                {
                    if (stamm_Buchung.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    // Declining ends the loop. Bookings from earlier rows, and from this row
                    // before the failure, stay in the list.
                    break;
                }
            }

            #endregion
        }
        /// <summary>
        /// Balance-list bookings for debtors. In this file, column 3 is the opening balance and
        /// columns 4 and 5 are the debit and credit movements.
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(List<string> listeOriginalSaldenlisteDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region einlesen
            StringReader reader;
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            // Same flow as the ledger version, including the skip check, the carry-forward filter
            // and up to three bookings per row.
            for (int i = 0; i < listeOriginalSaldenlisteDebitoren.Count; i++)
            {
                var saldenDebitoren = new Saldo();
                var stamm_Buchung = new Buchung();

                var stamm_Unterkonto = new Unterkonto();
                int Buchungskreis = 0;
                string alterAltKonto = string.Empty;
                string alterKonto = string.Empty;
                string alterUKonto = string.Empty;

                string[] saldenlisteDebitoren;

                try
                {
                    reader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteDebitoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteDebitoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {
                    // The raw text of column 1 is used here. The TryParse below strips leading
                    // zeros only when it succeeds.
                    stamm_Buchung.AltKonto = saldenlisteDebitoren[1].Replace("\"", string.Empty);

                    double testDouble2alt;
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDouble2alt))
                    {
                        stamm_Buchung.AltKonto = testDouble2alt.ToString();
                    }


                    //skipKonten einlesen
                    bool skip_konto_ausbelendet = false;

                    double testDoubleSk2;
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDoubleSk2))
                    {
                        skip_konto_ausbelendet = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stamm_Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip_konto_ausbelendet = kontenrahmen_Alt.SkipKonto_Check(stamm_Buchung.AltKonto);
                    }
                    if (skip_konto_ausbelendet)
                    {
                        continue;
                    }


                    // The Eindeutig variant for person accounts is used here, and for creditors as
                    // well.
                    stamm_Buchung.KONTO = stamm_Buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, stamm_Unterkonto).ToString();

                    if (stamm_Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stamm_Buchung);
                        continue;
                    }
                    else
                    {
                        //Kontofelder in temporaere Variablen merken
                        alterAltKonto = stamm_Buchung.AltKonto;
                        alterKonto = stamm_Buchung.KONTO;
                        alterUKonto = stamm_Buchung.UKONTO_KONTO;
                    }

                    //Saldenvortragskonten werden nicht gebucht
                    if (stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    saldenDebitoren.EbSaldo = Convert.ToDouble(saldenlisteDebitoren[3].Replace("\"", ""), MyCultureInfo);//EB-Vortrag (3)
                    if (saldenDebitoren.EbSaldo != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "7";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        // The ledger test runs first even for debtors. A debtor whose old number
                        // times the ledger multiplier is within the ledger limit therefore gets
                        // the ledger carry-forward account.
                        if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                               && Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        stamm_Buchung.BETRAG = saldenDebitoren.EbSaldo;
                        stamm_Buchung.WjMonat = 1;
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    }

                    saldenDebitoren.JvkzSoll = Convert.ToDouble(saldenlisteDebitoren[4].Replace("\"", ""), MyCultureInfo);//JVKZ-Soll (4)
                    if (saldenDebitoren.JvkzSoll != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "4";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        stamm_Buchung.BETRAG = saldenDebitoren.JvkzSoll;
                        stamm_Buchung.WjMonat = saldenDebitoren.Saldo_LetzterMonat_WjMonat(stamm_Buchung.WjMonat, faktoren);
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    }
                    saldenDebitoren.JvkZHaben = Convert.ToDouble(saldenlisteDebitoren[5].Replace("\"", ""), MyCultureInfo);//JVKZ-Haben (5)
                    if (saldenDebitoren.JvkZHaben != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "4";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        stamm_Buchung.BETRAG = saldenDebitoren.JvkZHaben * -1;
                        stamm_Buchung.WjMonat = saldenDebitoren.Saldo_LetzterMonat_WjMonat(stamm_Buchung.WjMonat, faktoren);
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);
                    }

                }

                catch (Exception es)
                {
                    if (stamm_Buchung.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    // Declining stops only the debtor bookings. DatenEinlesen still builds the
                    // creditor bookings afterwards.
                    break;
                }
            }

            #endregion
        }
        /// <summary>
        /// Balance-list bookings for creditors, using the same column layout as debtors.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(List<string> listeOriginalSaldenlisteKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region einlesen
            StringReader reader;
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            // Creditor version of the same flow, with its rows read from the payables balance
            // list.
            for (int i = 0; i < listeOriginalSaldenlisteKreditoren.Count; i++)
            {
                var saldenKreditoren = new Saldo();
                var stamm_Buchung = new Buchung();

                var stamm_Unterkonto = new Unterkonto();
                int Buchungskreis = 0;
                string alterAltKonto = string.Empty;
                string alterKonto = string.Empty;
                string alterUKonto = string.Empty;

                string[] saldenlisteKreditoren;

                try
                {
                    reader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteKreditoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);

                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteKreditoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {
                    stamm_Buchung.AltKonto = saldenlisteKreditoren[1].Replace("\"", string.Empty);

                    double testDouble2alt;
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDouble2alt))
                    {
                        stamm_Buchung.AltKonto = testDouble2alt.ToString();
                    }


                    //skipKonten einlesen
                    bool skip_konto_ausbelendet = false;

                    double testDoubleSk2;
                    if (double.TryParse(stamm_Buchung.AltKonto, out testDoubleSk2))
                    {
                        skip_konto_ausbelendet = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stamm_Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip_konto_ausbelendet = kontenrahmen_Alt.SkipKonto_Check(stamm_Buchung.AltKonto);
                    }
                    if (skip_konto_ausbelendet)
                    {
                        continue;
                    }


                    stamm_Buchung.KONTO = stamm_Buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, stamm_Unterkonto).ToString();

                    if (stamm_Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stamm_Buchung);
                        continue;
                    }
                    else
                    {
                        //Kontofelder in temporaere Variablen merken
                        alterAltKonto = stamm_Buchung.AltKonto;
                        alterKonto = stamm_Buchung.KONTO;
                        alterUKonto = stamm_Buchung.UKONTO_KONTO;
                    }

                    //Saldenvortragskonten werden nicht gebucht
                    if (stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || stamm_Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    saldenKreditoren.EbSaldo = Convert.ToDouble(saldenlisteKreditoren[3].Replace("\"", ""), MyCultureInfo);//EB-Vortrag (3)
                    if (saldenKreditoren.EbSaldo != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "7";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        // A creditor gets the creditor carry-forward account only if its old
                        // number fails both the ledger test and the debtor test.
                        if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                               && Convert.ToInt64(stamm_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        stamm_Buchung.BETRAG = saldenKreditoren.EbSaldo;
                        stamm_Buchung.WjMonat = 1;
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    }

                    saldenKreditoren.JvkzSoll = Convert.ToDouble(saldenlisteKreditoren[4].Replace("\"", ""), MyCultureInfo);//JVKZ-Soll (4)
                    if (saldenKreditoren.JvkzSoll != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "4";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        stamm_Buchung.BETRAG = saldenKreditoren.JvkzSoll;
                        stamm_Buchung.WjMonat = saldenKreditoren.Saldo_LetzterMonat_WjMonat(stamm_Buchung.WjMonat, faktoren);
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);

                    }
                    saldenKreditoren.JvkZHaben = Convert.ToDouble(saldenlisteKreditoren[5].Replace("\"", ""), MyCultureInfo);//JVKZ-Haben (5)
                    if (saldenKreditoren.JvkZHaben != 0)
                    {
                        stamm_Buchung = new Buchung();
                        stamm_Unterkonto = new Unterkonto();

                        stamm_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stamm_Buchung.BUCHUNGSKREIS = Buchungskreis;
                        stamm_Buchung.BUCHUNGSSL = "4";

                        stamm_Buchung.AltKonto = alterAltKonto;
                        stamm_Buchung.KONTO = alterKonto;
                        stamm_Buchung.UKONTO_KONTO = alterUKonto;

                        stamm_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        stamm_Buchung.BETRAG = saldenKreditoren.JvkZHaben * -1;
                        stamm_Buchung.WjMonat = saldenKreditoren.Saldo_LetzterMonat_WjMonat(stamm_Buchung.WjMonat, faktoren);
                        stamm_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(stamm_Buchung.WjMonat)).ToShortDateString();
                        stamm_Buchung.KaldenderJahrMonat = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        stamm_Buchung.KaldenderJahrJahr = DateTime.Parse(stamm_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stamm_Buchung.BELEGDATUM = stamm_Buchung.BUCHUNGSDATUMTAG;
                        stamm_Buchung.BELEGNR = stamm_Buchung.KONTO + "_" + stamm_Buchung.WjMonat.ToString();
                        stamm_Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(stamm_Buchung);
                    }

                }
                catch (Exception es)
                {
                    if (stamm_Buchung.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    // Declining ends only this method. Bookings added so far, including those from
                    // the ledger and debtor lists, remain.
                    break;
                }
            }

            #endregion
        }

        /// <summary>
        /// Fills ledger balance records dated at the end of the fiscal year and booked against the
        /// clearing account.
        /// </summary>
        private void SaldenlisteSachkonten(List<string> listeOriginalSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region einlesen
            StringReader reader;
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count; i++)
            {
                var saldenSachkonto = new Saldo();

                var stamm_Unterkonto = new Unterkonto();

                string[] saldenlisteSachkonten;

                try
                {
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteSachkonten = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteSachkonten = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {
                    // Balance records are dated at the end of the fiscal year, and every one of
                    // them uses the clearing account as counter-account.
                    saldenSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    saldenSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldenSachkonto.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // This account must be numeric, which also drops leading zeros. The debtor and
                    // creditor variants keep the raw text.
                    saldenSachkonto.AltKonto = Convert.ToInt64(saldenlisteSachkonten[1].Replace("\"", "")).ToString();
                    // The name comes from column 2 of the balance list.
                    saldenSachkonto.BEZEICHNUNG = saldenlisteSachkonten[2].Replace("\"", "");

                    saldenSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldenSachkonto.AltKonto, faktoren.KrWechselAktiv);

                    //Kontonummern, die erweitert werden, bekommen einen Punkt in der Kontonummer angehängt
                    var splitter = saldenSachkonto.KONTO.Split('.');
                    if (splitter.Length > 1)
                    {
                        // Only the main account is kept in the balance. The part after the dot is
                        // not used here.
                        saldenSachkonto.KONTO = splitter[0];
                    }

                    saldenSachkonto.TypKonto = "S";

                    // The main account must be a whole number for Convert.ToInt64, or the row goes
                    // to the error handler before any amount is read.
                    saldenSachkonto.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldenSachkonto.KONTO), saldenSachkonto.AltKonto, faktoren);


                    saldenSachkonto.EbSaldo = Convert.ToDouble(saldenlisteSachkonten[7].Replace("\"", ""), MyCultureInfo);//EB-Vortrag (7)
                    // A positive opening balance is stored as a negative credit; zero or negative
                    // is stored as debit. For example, 500 gives EbHaben -500.
                    if ((saldenSachkonto.EbSaldo > 0))
                    {
                        saldenSachkonto.EbHaben = saldenSachkonto.EbSaldo * -1;
                    }
                    else
                    {
                        // A zero opening balance lands here as EbSoll 0, and EbHaben is left as it
                        // was.
                        saldenSachkonto.EbSoll = saldenSachkonto.EbSaldo;
                    }
                    saldenSachkonto.JvkzSoll = Convert.ToDouble(saldenlisteSachkonten[8].Replace("\"", ""), MyCultureInfo);//JVKZ-Soll (8)
                    saldenSachkonto.JvkZHaben = Convert.ToDouble(saldenlisteSachkonten[9].Replace("\"", ""), MyCultureInfo);//JVKZ-Haben (9)
                    // SaldoLetzterMonat gets the same two movement columns, parsed a second time
                    // with the same culture.
                    saldenSachkonto.SaldoLetzterMonat(Convert.ToDouble(saldenlisteSachkonten[8].Replace("\"", ""), MyCultureInfo), Convert.ToDouble(saldenlisteSachkonten[9].Replace("\"", ""), MyCultureInfo), faktoren);
                    // Worked example: debit 1200.50 and credit 200.25 give a movement of 1000.25.
                    // With an opening balance of 300, the end balance is 1300.25. Both are rounded
                    // to two decimals.
                    saldenSachkonto.JahrBewegung = Math.Round((saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben), 2);
                    saldenSachkonto.EndSaldo = Math.Round((saldenSachkonto.EbSaldo + saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben), 2);
                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldenSachkonto);

                }
                catch (Exception es)
                {
                    if (saldenSachkonto.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    // Declining a row error leaves the method before sorting, so the list keeps
                    // its insertion order.
                    return;
                }
            }

            #endregion
            #region Sortierung
            try
            {
                // The balance records are sorted numerically by KONTO. On failure, a message is
                // shown and the list keeps its insertion order.
                var query = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO));
                thirdPartyProvidersImport.ListeSaldenSachkonten = query.ToList();

            }
            catch (Exception ep)
            {
                MessageBox.Show(ep.Message, "Hinweis Sortieren Sachkonten");
            }
            #endregion
        }

        /// <summary>
        /// Debtor balance records, with the opening balance in column 3 and the movements in
        /// columns 4 and 5.
        /// </summary>
        private void SaldenlisteDebitoren(List<string> listeOriginalSaldenlisteDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region einlesen
            StringReader reader;
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 0; i < listeOriginalSaldenlisteDebitoren.Count; i++)
            {
                var saldenDebitoren = new Saldo();

                var stamm_Unterkonto = new Unterkonto();

                string[] saldenlisteDebitoren;

                try
                {
                    reader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteDebitoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteDebitoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {
                    // Debtor balance records mirror the ledger version, with their own columns and
                    // type D.
                    saldenDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    saldenDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldenDebitoren.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // The debtor account is passed on unchanged, so leading zeros reach the
                    // converter.
                    saldenDebitoren.AltKonto = saldenlisteDebitoren[1].Replace("\"", "");
                    saldenDebitoren.BEZEICHNUNG = saldenlisteDebitoren[2].Replace("\"", "");

                    // Because AltKonto keeps its leading zeros here, the converter receives
                    // "010001" rather than "10001".
                    saldenDebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldenDebitoren.AltKonto, faktoren.KrWechselAktiv);

                    //Kontonummern, die erweitert werden, bekommen einen Punkt in der Kontonummer angehängt
                    var splitter = saldenDebitoren.KONTO.Split('.');
                    if (splitter.Length > 1)
                    {
                        saldenDebitoren.KONTO = splitter[0];
                    }

                    saldenDebitoren.TypKonto = "D";

                    // NEU_KontoNummernErweiternKonto gets the main account as Int64 and the raw
                    // old account text.
                    saldenDebitoren.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldenDebitoren.KONTO), saldenDebitoren.AltKonto, faktoren);


                    saldenDebitoren.EbSaldo = Convert.ToDouble(saldenlisteDebitoren[3].Replace("\"", ""), MyCultureInfo);//EB-Vortrag (3)
                    if ((saldenDebitoren.EbSaldo > 0))
                    {
                        saldenDebitoren.EbHaben = saldenDebitoren.EbSaldo * -1;
                    }
                    else
                    {
                        saldenDebitoren.EbSoll = saldenDebitoren.EbSaldo;
                    }
                    saldenDebitoren.JvkzSoll = Convert.ToDouble(saldenlisteDebitoren[4].Replace("\"", ""), MyCultureInfo);//JVKZ-Soll (4)
                    saldenDebitoren.JvkZHaben = Convert.ToDouble(saldenlisteDebitoren[5].Replace("\"", ""), MyCultureInfo);//JVKZ-Haben (5)
                    saldenDebitoren.SaldoLetzterMonat(Convert.ToDouble(saldenlisteDebitoren[4].Replace("\"", ""), MyCultureInfo), Convert.ToDouble(saldenlisteDebitoren[5].Replace("\"", ""), MyCultureInfo), faktoren);
                    saldenDebitoren.JahrBewegung = Math.Round((saldenDebitoren.JvkzSoll - saldenDebitoren.JvkZHaben), 2);
                    // Example: opening -100, debit 400 and credit 50 give an end balance of 250.
                    saldenDebitoren.EndSaldo = Math.Round((saldenDebitoren.EbSaldo + saldenDebitoren.JvkzSoll - saldenDebitoren.JvkZHaben), 2);
                    thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldenDebitoren);


                }
                catch (Exception es)
                {
                    if (saldenDebitoren.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    // Declining leaves before the sort, so the debtor balances added so far stay
                    // in file order.
                    return;
                }
            }


            #endregion
            #region Sortierung
            try
            {
                // A non-numeric KONTO here shows a message and leaves the debtor balances
                // unsorted.
                var query = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(debitoren => Convert.ToInt64(debitoren.KONTO));
                thirdPartyProvidersImport.ListeSaldenDebitoren = query.ToList();

            }
            catch (Exception ep)
            {
                MessageBox.Show(ep.Message, "Hinweis Sortieren Debitoren");
            }
            #endregion
        }

        /// <summary>
        /// Creditor balance records, with the same column layout as debtors.
        /// </summary>
        private void SaldenlisteKreditoren(List<string> listeOriginalSaldenlisteKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region einlesen
            StringReader reader;
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 0; i < listeOriginalSaldenlisteKreditoren.Count; i++)
            {
                var saldenKreditoren = new Saldo();

                var stamm_Unterkonto = new Unterkonto();

                string[] saldenlisteKreditoren;

                try
                {
                    reader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteKreditoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }

                catch (Exception)
                {
                    reader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    {
                        Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        Microsoft.VisualBasic.FileIO.TextFieldParser tfp = textFieldParser;
                        saldenlisteKreditoren = tfp.ReadFields();
                        tfp.Dispose();
                    }
                    reader.Dispose();
                    reader = null;
                }


                try
                {
                    // Creditor balance records mirror the debtor version, with type K and the
                    // payables balance list as source.
                    saldenKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    saldenKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldenKreditoren.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // The creditor account is passed on unchanged, as for debtors.
                    saldenKreditoren.AltKonto = saldenlisteKreditoren[1].Replace("\"", "");
                    saldenKreditoren.BEZEICHNUNG = saldenlisteKreditoren[2].Replace("\"", "");

                    // As for debtors, the raw text of column 1 goes to the person converter.
                    saldenKreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldenKreditoren.AltKonto, faktoren.KrWechselAktiv);

                    //Kontonummern, die erweitert werden, bekommen einen Punkt in der Kontonummer angehängt
                    var splitter = saldenKreditoren.KONTO.Split('.');
                    if (splitter.Length > 1)
                    {
                        saldenKreditoren.KONTO = splitter[0];
                    }

                    saldenKreditoren.TypKonto = "K";

                    // The main account must be a whole number here as well, or the row goes to the
                    // error handler.
                    saldenKreditoren.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldenKreditoren.KONTO), saldenKreditoren.AltKonto, faktoren);


                    saldenKreditoren.EbSaldo = Convert.ToDouble(saldenlisteKreditoren[3].Replace("\"", ""), MyCultureInfo);//EB-Vortrag (3)
                    if ((saldenKreditoren.EbSaldo > 0))
                    {
                        saldenKreditoren.EbHaben = saldenKreditoren.EbSaldo * -1;
                    }
                    else
                    {
                        saldenKreditoren.EbSoll = saldenKreditoren.EbSaldo;
                    }
                    saldenKreditoren.JvkzSoll = Convert.ToDouble(saldenlisteKreditoren[4].Replace("\"", ""), MyCultureInfo);//JVKZ-Soll (4)
                    saldenKreditoren.JvkZHaben = Convert.ToDouble(saldenlisteKreditoren[5].Replace("\"", ""), MyCultureInfo);//JVKZ-Haben (5)
                    saldenKreditoren.SaldoLetzterMonat(Convert.ToDouble(saldenlisteKreditoren[4].Replace("\"", ""), MyCultureInfo), Convert.ToDouble(saldenlisteKreditoren[5].Replace("\"", ""), MyCultureInfo), faktoren);
                    saldenKreditoren.JahrBewegung = Math.Round((saldenKreditoren.JvkzSoll - saldenKreditoren.JvkZHaben), 2);
                    // Example: opening 0, debit 80.10 and credit 100 give an end balance of -19.9.
                    saldenKreditoren.EndSaldo = Math.Round((saldenKreditoren.EbSaldo + saldenKreditoren.JvkzSoll - saldenKreditoren.JvkZHaben), 2);
                    thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldenKreditoren);


                }
                catch (Exception es)
                {
                    if (saldenKreditoren.ErrorResult(es, i).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }


            #endregion
            #region Sortierung
            try
            {
                // A non-numeric KONTO here shows a message and leaves the creditor balances
                // unsorted.
                var query = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(kreditoren => Convert.ToInt64(kreditoren.KONTO));
                thirdPartyProvidersImport.ListeSaldenKreditoren = query.ToList();

            }
            catch (Exception ep)
            {
                MessageBox.Show(ep.Message, "Hinweis Sortieren Kreditoren");
            }
            #endregion
        }

        #endregion
    }
}
