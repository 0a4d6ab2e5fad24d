/*
 * Turns a cash register audit export, a folder whose index.xml describes the CSV tables, into
 * client master data, ledger accounts and postings. CanConvert and SetControls only check file
 * names and provider names. MandantenstammAusWirtschaftsjahr reads the client and its fiscal year
 * range from cashpointclosing.csv. DatenEinlesen finds the CSV files and runs the readers in a
 * fixed order: the column maps from index.xml first, then the receipts, then the VAT lines, then
 * the card payments. Each later step depends on state that an earlier one leaves in the instance
 * dictionaries, mainly DictBelege and Dict_Kassen_Konten.
 */
using Microsoft.VisualBasic.FileIO;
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
    /// Provider for one export format. The dictionaries below are rebuilt on each DatenEinlesen run
    /// and carry data between its private steps, so one instance should not run two imports at the
    /// same time.
    /// </summary>
    class VectronKasse : IThirdPartyProvider
    {
        #region Initialisieren

        /// <summary>
        /// Receipts from transactions.csv, keyed by SortNumber (register id, BON_ID and Z_NR joined
        /// by underscores). Buchungssaetze posts a VAT line only when its own key is found here,
        /// and it takes the operator name from the matching entry.
        /// </summary>
        private Dictionary<string, Buchung> DictBelege { get; set; }
        /// <summary>
        /// Maps each transactions.csv column name to its zero-based position, as listed in
        /// index.xml; BelegeErmitteln reads its fields through it.
        /// </summary>
        private Dictionary<string, int> DictTransactions { get; set; }
        /// <summary>
        /// Maps each register id, read from the first column of transactions_vat.csv, to the ledger
        /// account created for it. Buchungssaetze fills it, and Kartenumsaetze only posts payments
        /// whose register appears here.
        /// </summary>
        private Dictionary<string, long> Dict_Kassen_Konten { get; set; }
        /// <summary>
        /// Column name to zero-based position for payment.csv, filled from index.xml by
        /// DatenfelderErmitteln.
        /// </summary>
        private Dictionary<string, int> Dict_KartenUmsatz { get; set; }

        /// <summary>
        /// Text encoding for every CSV read in this class; it must be set before
        /// MandantenstammAusWirtschaftsjahr or DatenEinlesen is called to have any effect.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        #endregion

        #region IThirdPartyProvider Members

        #region Übergabeparameter

        /// <summary>
        /// Fixed processing mode reported to the host; the host cannot change it.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Automatikbuchung"; }
        }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// The constant flags from here on tell the host which options apply. Only postings,
        /// general ledger accounts, financial bookkeeping and tax key handling are enabled and
        /// preselected; controlling, assets, debtors, creditors, open items and balance lists stay
        /// off.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return true; }
        }

        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }

        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }

        public bool chk_Debitoren_Enabled
        {
            get { return false; }
        }

        public bool chk_Debitoren_Checked
        {
            get { return false; }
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
            get { return false; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return false; }
        }

        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }

        /// <summary>
        /// Client data is preselected but not enabled, so the user cannot turn it off.
        /// </summary>
        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }
        public bool chk_OpListen_Checked
        {
            get { return false; }
        }

        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }

        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Enabled
        {
            get { return false; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return false; }
        }

        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        public bool FreieFelder
        {
            get { return false; }
        }

        /// <summary>
        /// Returns true, so the host applies its standard account skip handling; each posting is
        /// also checked through SkipKonto_Check below.
        /// </summary>
        public bool skipKonten_Standard
        {
            get { return true; }
        }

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

        /// <summary>
        /// Both prefix values are zero because prefix handling is turned off by the flags above.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }

        /// <summary>
        /// No ToString override is shown, so this yields the namespace-qualified type name; callers
        /// take Split('.').Last() to get the bare class name.
        /// </summary>
        public string NameDerKlasse
        {
            get { return ToString(); }
        }

        #endregion

        #region Überprüfung der Vollständigkeit der Übergabeparameter

        /// <summary>
        /// Returns true only when all four required export files occur among the given paths. Only
        /// the file name part is compared, in lower case, so folder names and letter case do not
        /// matter and the files are not opened. transactions.csv and payment.csv are optional here,
        /// although DatenEinlesen uses them. An empty list gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The names must stay in lower case because each file name is lowered before the
            // comparison.
            string transactions_vat = "transactions_vat.csv";
            string index = "index.xml";
            string cashregister = "cashregister.csv";
            string cashpointclosing = "cashpointclosing.csv";

            bool Found_transactions_vat = false;
            bool Found_index = false;
            bool Found_cashregister = false;
            bool Found_cashpointclosing = false;

            foreach (string s in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(s);

                if (fi.Name.ToLower().Equals(transactions_vat))
                {
                    Found_transactions_vat = true;
                }

                if (fi.Name.ToLower().Equals(index))
                {
                    Found_index = true;
                }
                if (fi.Name.ToLower().Equals(cashregister))
                {
                    Found_cashregister = true;
                }
                if (fi.Name.ToLower().Equals(cashpointclosing))
                {
                    Found_cashpointclosing = true;
                }
            }
            // A path list that lacks, for example, index.xml returns false even when the three CSV
            // files are present.
            return Found_transactions_vat && Found_index && Found_cashregister && Found_cashpointclosing;
        }

        /// <summary>
        /// Hier werden die Provider aufgenommen, die wir als Kryteriew ansehen,
        /// dass die Daten dann exakt passen. 
        /// Das ist einfach nur als ein weiteres Hilfsmittle implementiert.
        /// </summary>
        /// <returns></returns>
        public List<string> EmbeddedProvider()
        {
            // Provider names treated as an exact match for this export format; SetControls
            // compares against them.
            return new List<string>()
            {
                "Vectron Kassensystem",
                "bluepos",
            };
        }

        /// <summary>
        /// Returns true when ProviderName equals one of the EmbeddedProvider entries using
        /// case-sensitive string equality; any other name, including null, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Embedded = false;

            foreach (string Provider in EmbeddedProvider())
            {
                if (Provider == ProviderName)
                {
                    Embedded = true;
                    break;
                }
            }

            return Embedded;
        }

        #endregion

        #region Mandantenstamm auslesen

        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm. In manual mode, Analyse first
        /// checks the folder. If that check fails and the error dialog returns OK, an entry with an
        /// empty client number is returned at once. If the check passes, or in automatic mode, the
        /// client's address comes from the first data row of cashpointclosing.csv, and the fiscal
        /// year spans the earliest to the latest month found in its second column. Any
        /// dtb_mandant2.csv under the path is then handed to MandantenstammGespeichert.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstamm = new List<Mandantenstamm>();

            Mandantenstamm mandant = new Mandantenstamm();
            // Only the exact string "manuell" triggers the folder check; every other value counts
            // as passed.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ThirdPartyProvider: ProviderName, PathImport: PathZeitraum, mandantenstamm: mandant);
            }
            else
            {
                mandant.Result = true;
            }

            List<string> ResultFile;

            #region Prüfung auf ca die gleichen Datenfelder 
            if (mandant.Result == false)
            {
                // Both results are compared as their names, so only an OK result leads to the
                // early return. Any other result falls through to the dtb_mandant2.csv search
                // below.
                if (analyse.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandant.Mandantennummer = string.Empty;
                    mandantenstamm.Add(mandant);
                    return mandantenstamm;
                }
            }
            #endregion

            #region Mandant(en) Feststellen
            else
            {
                List<string> Files_DatenPfad = new List<string>();

                // Every cashpointclosing.csv in all subfolders counts, so a folder that holds
                // several exports is found here.
                Files_DatenPfad = Directory.EnumerateFiles(path: PathZeitraum,
                    searchPattern: "cashpointclosing.csv".ToLower(),
                    searchOption: System.IO.SearchOption.AllDirectories).ToList();

                // More than one file means the data spans several exports. The method then returns
                // an entry with an empty number and Result false instead of choosing one of them.
                if (Files_DatenPfad.Count() > 1)
                {
                    string Anzahl_Jahre = mandant.Error_AnzahlJahre_Result(
                        Files_DatenPfad.Count(), NameDerKlasse.Split('.').Last()).ToString();

                    Files_DatenPfad.Clear();

                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    mandantenstamm.Add(mandant);
                    return mandantenstamm;
                }

                #region Files einlesen
                List<string> FilesTransactions_Vat = new List<string>();

                List<string> readlines_Data = new List<string>();
                #endregion

                FileInfo fileInfo;
                StringReader stringReader;
                try
                {
                    // Only the first file found is read; after the check above there is at most
                    // one.
                    FilesTransactions_Vat = Directory.EnumerateFiles(path: PathZeitraum,
                 searchPattern: "cashpointclosing.csv".ToLower(),
                 searchOption: System.IO.SearchOption.AllDirectories).ToList();

                    if (FilesTransactions_Vat.Count() > 0)
                    {
                        fileInfo = new FileInfo(FilesTransactions_Vat[0]);


                        // Skip(1) drops the header row, so readlines_Data[0] is the first data
                        // row.
                        readlines_Data = File.ReadAllLines(
                            path: FilesTransactions_Vat[0],
                            encoding: encoding).Skip(1).ToList();

                        string[] readFieldsArray;
                        TextFieldParser textFieldParser;


                        // The row is parsed with quote handling first. If TextFieldParser throws,
                        // for example on an unbalanced quote, the same row is parsed again with
                        // plain splitting on semicolons. In that second case the quotes stay
                        // inside the fields, which is why every field below strips them with
                        // Replace. A file with no data row makes both attempts fail on the index,
                        // and the outer catch leaves the address fields unset.
                        try
                        {
                            stringReader = new StringReader(
                                readlines_Data[0]);

                            textFieldParser = new TextFieldParser(reader: stringReader);
                            textFieldParser.Delimiters = new String[] { ";" };
                            textFieldParser.TextFieldType = FieldType.Delimited;
                            textFieldParser.HasFieldsEnclosedInQuotes = true;
                            readFieldsArray = textFieldParser.ReadFields();
                            textFieldParser.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception e)
                        {
                            e.ToString();

                            stringReader = new StringReader(
                                readlines_Data[0]);

                            textFieldParser = new TextFieldParser(reader: stringReader);
                            textFieldParser.Delimiters = new String[] { ";" };
                            textFieldParser.TextFieldType = FieldType.Delimited;
                            textFieldParser.HasFieldsEnclosedInQuotes = false;
                            readFieldsArray = textFieldParser.ReadFields();
                            textFieldParser.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }



                        // Fields 7 to 13 of the first data row supply name, street, postal code,
                        // city, country, tax number and VAT ID, in that order. Rows with fewer
                        // fields throw, and the outer catch leaves the remaining fields unset.
                        mandant.Name1 = readFieldsArray[7].Replace("\"", string.Empty);
                        mandant.Kurzbezeichnung = mandant.Name1;
                        mandant.Strasse = readFieldsArray[8].Replace("\"", string.Empty);
                        mandant.Plz = readFieldsArray[9].Replace("\"", string.Empty);
                        mandant.Ort = readFieldsArray[10].Replace("\"", string.Empty);
                        // The three-letter country code is shortened, so "DEU" becomes "D". Every
                        // occurrence of DEU inside the value is replaced.
                        mandant.EuLand = readFieldsArray[11].Replace("\"", string.Empty).Replace("DEU", "D");
                        mandant.SteuerNummer = readFieldsArray[12].Replace("\"", string.Empty);
                        mandant.UstID = readFieldsArray[13].Replace("\"", string.Empty);
                        // The folder of the export file is stored as the client's source path.
                        mandant.PathOriginalFibu = fileInfo.DirectoryName;
                        mandant.Provider = NameDerKlasse.Split('.').Last();
                        mandant.Result = true;
                    }
                }
                catch (Exception e1)
                {
                    e1.ToString();
                }

                #region Auslesen des WjBeginn + WjEnde
                // Every data row contributes the month of its timestamp in field 1. The fiscal
                // year starts on the first day of the earliest month and ends on the last day of
                // the latest month. If the address step failed, readlines_Data may be empty and no
                // year fields are set.
                try
                {
                    List<DateTime> dateTimes = new List<DateTime>();

                    // Each row is parsed in the same two stages as above, with quote handling
                    // first and plain splitting as the fallback.
                    foreach (string line in readlines_Data)
                    {
                        string[] readFieldsArray;
                        TextFieldParser textFieldParser;

                        try
                        {
                            stringReader = new StringReader(
                                line);

                            textFieldParser = new TextFieldParser(reader: stringReader);
                            textFieldParser.Delimiters = new String[] { ";" };
                            textFieldParser.TextFieldType = FieldType.Delimited;
                            textFieldParser.HasFieldsEnclosedInQuotes = true;
                            readFieldsArray = textFieldParser.ReadFields();
                            textFieldParser.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception e)
                        {
                            e.ToString();

                            stringReader = new StringReader(
                                line);

                            textFieldParser = new TextFieldParser(reader: stringReader);
                            textFieldParser.Delimiters = new String[] { ";" };
                            textFieldParser.TextFieldType = FieldType.Delimited;
                            textFieldParser.HasFieldsEnclosedInQuotes = false;
                            readFieldsArray = textFieldParser.ReadFields();
                            textFieldParser.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }

                        // Field 1 is expected in the form YYYY-MM-DDThh:mm:ss. Splitting on T and
                        // then on "-" yields year, month and day; any other layout gives a
                        // different part count and the row is skipped.
                        string[] readdate = readFieldsArray[1].Split('T')[0].Split('-');

                        if (readdate.Length == 3)
                        {
                            string Year = readdate[0];
                            string Month = readdate[1];

                            // Builds "01.MM.YYYY" and parses it with the current culture. The day
                            // is dropped, so all rows of one month add the same first-of-month
                            // value.
                            if (DateTime.TryParse("01." + Month + "." + Year, out DateTime dt))
                            {
                                dateTimes.Add(dt);
                            }
                        }
                    }
                    if (dateTimes.Count > 0)
                    {
                        // Jahr is the earliest year among the rows.
                        mandant.Jahr = Convert.ToString(dateTimes.Min(d => d.Year));

                        // WjBeginn is the first of the earliest month, written as a short date
                        // string in the current culture.
                        mandant.WjBeginn = Convert.ToString(dateTimes.Min(d => d).ToShortDateString());

                        // The latest first-of-month also has the largest year, so month and year
                        // below describe the same month.
                        mandant.WjEndeMonat = dateTimes.Max(d => d).Month.ToString("00");
                        mandant.WjEndeJahr = Convert.ToString((dateTimes.Max(d => d.Year)));
                        // The last day comes from DaysInMonth. A latest month of 2 in a leap year
                        // gives 29, and month 4 gives 30.
                        mandant.WjEndeTag = DateTime.DaysInMonth(
                            Convert.ToInt32(mandant.WjEndeJahr),
                            Convert.ToInt32(mandant.WjEndeMonat)).ToString();


                        // The month is zero padded, so month 3 gives "31.03." followed
                        // by the year.
                        mandant.WjEnde = mandant.WjEndeTag + "." +
                            mandant.WjEndeMonat + "." +
                            mandant.WjEndeJahr;
                    }
                }
                catch (Exception e2)
                {
                    e2.ToString();
                }
                #endregion

                FilesTransactions_Vat.Clear();



                readlines_Data.Clear();
            }


            // This search also runs when the manual check failed but the dialog did not return OK.
            ResultFile = Directory.EnumerateFiles(path: PathZeitraum,
                 searchPattern: "dtb_mandant2.csv",
                 searchOption: System.IO.SearchOption.AllDirectories).ToList();

            if (ResultFile.Count() > 0)
            {
                // The found files are passed together with the entry; what is taken from them is
                // decided inside MandantenstammGespeichert.
                mandant.MandantenstammGespeichert(mandant, ResultFile);
            }

            mandantenstamm.Add(mandant);
            #endregion

            return mandantenstamm;
        }

        #endregion

        #region Daten einlesen

        /// <summary>
        /// Entry point for the import. It collects the paths of the four known CSV files anywhere
        /// below Path_Import, in any letter case, and keeps the last match when a name occurs more
        /// than once. Paths are kept only when postings are selected, so with Chk_Buchungen off
        /// nothing is read. The steps then run in dependency order. DatenfelderErmitteln first
        /// builds the column maps. BelegeErmitteln fills DictBelege, which Buchungssaetze needs to
        /// accept postings. Buchungssaetze fills Dict_Kassen_Konten, which Kartenumsaetze needs to
        /// find register accounts.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            bool Transakionsdaten = false;
            bool Buchungsdaten = false;
            bool Kassendaten = false;
            bool Kartenumsatzdaten = false;

            string pathBelege = String.Empty;
            string pathBuchungen = String.Empty;
            string pathKassenstamm = String.Empty;
            string pathPayment = String.Empty;

            // The register-to-account map is rebuilt for every run, so accounts from an earlier
            // import on this instance are not reused.
            Dict_Kassen_Konten = new Dictionary<string, long>();
            DictBelege = new Dictionary<string, Buchung>();

            List<string> FilesPath = new List<string>();
            FilesPath = Directory.EnumerateFiles(
                path: faktoren.Path_Import,
                searchPattern: "*.csv",
                searchOption: System.IO.SearchOption.AllDirectories).ToList();

            FileInfo fileInfo;
            foreach (string file in FilesPath)
            {
                fileInfo = new FileInfo(file);

                string FileName = fileInfo.Name.ToLower();

                if (FileName.Equals("transactions_vat.csv"))
                {
                    Buchungsdaten = true;
                    if (faktoren.Chk_Buchungen == true)
                    {
                        pathBuchungen = fileInfo.FullName;
                    }
                }
                else if (FileName.Equals("transactions.csv"))
                {
                    Transakionsdaten = true;
                    if (faktoren.Chk_Buchungen == true)
                    {
                        pathBelege = fileInfo.FullName;
                    }
                }
                else if (FileName.Equals("cashregister.csv"))
                {
                    Kassendaten = true;
                    if (faktoren.Chk_Buchungen == true)
                    {
                        pathKassenstamm = fileInfo.FullName;
                    }
                }
                else if (FileName.Equals("payment.csv"))
                {
                    Kartenumsatzdaten = true;
                    if (faktoren.Chk_Buchungen == true)
                    {
                        pathPayment = fileInfo.FullName;
                    }
                }
            }

            // Called before any posting is built. Buchungssaetze later maps tax keys through
            // kontenrahmen_Alt.Dict_SSL and records unmatched ones in Dict_SSL_Fehlende.
            kontenrahmen_Alt.Get_SSL(faktoren);

            // Column positions must be known before any CSV row is interpreted, because the
            // readers look fields up by name.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Receipts are read before the VAT lines, because a VAT line is posted only when its
            // receipt key is already in DictBelege.
            if (string.IsNullOrEmpty(pathBelege) == false)
            {
                BelegeErmitteln(pathBelege, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (string.IsNullOrEmpty(pathBuchungen) == false)
            {
                Buchungssaetze(pathKassenstamm, pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Card payments come last, because their register accounts exist only after
            // Buchungssaetze has run.
            if (string.IsNullOrEmpty(pathPayment) == false)
            {
                Kartenumsaetze(pathKassenstamm, pathPayment, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads index.xml and builds one column-name-to-position map per known table.
        /// cashregister.csv goes to Dict_Sachkonten, transactions_vat.csv to Dict_Buchungen,
        /// transactions.csv to DictTransactions and payment.csv to Dict_KartenUmsatz. All four maps
        /// are replaced with empty ones first, so a missing table leaves its map empty. Later
        /// lookups then miss, and rows are skipped instead of being read from the wrong columns.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            DictTransactions = new Dictionary<string, int>();
            Dict_KartenUmsatz = new Dictionary<string, int>();

            List<string> Files_DatenPfad = new List<string>();

            Files_DatenPfad = Directory.EnumerateFiles(path: faktoren.Path_Import,
                searchPattern: "index.xml",
                searchOption: System.IO.SearchOption.AllDirectories).ToList();

            // With no index.xml anywhere below Path_Import, all maps stay empty and no message is
            // shown. Register accounts are still created from the first column, but no postings
            // are produced.
            if (Files_DatenPfad.Count > 0)
            {
                DirectoryInfo dirInfo = new DirectoryInfo(Files_DatenPfad.First());
                string Dir = dirInfo.Parent.ToString();

                if (File.Exists(
                    Path.Combine(Files_DatenPfad[0])) == true)
                {
                    XmlDocument xmlDocument = new XmlDocument();
                    // With no resolver, Load does not fetch the DTD or any other external resource
                    // that index.xml refers to, so the file loads without network or file access
                    // beyond itself.
                    xmlDocument.XmlResolver = null;

                    try
                    {
                        xmlDocument.Load(Path.Combine(Files_DatenPfad[0]));
                        XmlNode node;

                        // Visits every Table element under any Media element. Each table is
                        // matched to a file by the text of its URL child.
                        foreach (XmlNode nodePath in xmlDocument.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            #region cashregister.csv
                            // The match is a lowercase substring test on URL.
                            // "transactions_vat.csv" does not contain "transactions.csv", so the
                            // two transaction tables are told apart correctly. A table without a
                            // URL child throws, and the outer catch ends the whole loop.
                            if ((nodePath.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("cashregister.csv"))
                            {
                                // Columns are the child nodes of VariableLength. If it is missing,
                                // the loop below throws and the catch moves on to the next table.
                                node = nodePath.SelectSingleNode("VariableLength");

                                try
                                {
                                    // i is the column position. It grows only for child nodes that
                                    // have a Name, so their order in index.xml must match the
                                    // column order in the CSV.
                                    int i = 0;
                                    foreach (XmlNode xmlNode in node.ChildNodes) // immer der Nächste Datensatz
                                    {
                                        Datenfeld record = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element throws here and is
                                            // skipped without advancing i.
                                            record.Feld = xmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e1)
                                        {
                                            e1.ToString();
                                            continue;
                                        }

                                        // When a name appears twice, the first position is kept,
                                        // but i still advances so later columns keep their places.
                                        if (!(thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(record.Feld)))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(record.Feld, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception e)
                                {
                                    e.ToString();
                                    continue;
                                }
                            }
                            #endregion

                            #region transactions_vat.csv
                            // Same mapping for the VAT transaction lines; Buchungssaetze reads its
                            // fields through Dict_Buchungen.
                            if ((nodePath.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("transactions_vat.csv"))
                            {
                                node = nodePath.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode xmlNode in node.ChildNodes) // immer der Nächste Datensatz
                                    {
                                        Datenfeld record = new Datenfeld();
                                        try
                                        {
                                            record.Feld = xmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e1)
                                        {
                                            e1.ToString();
                                            continue;
                                        }

                                        if (!(thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(record.Feld)))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(record.Feld, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception e)
                                {
                                    e.ToString();
                                    continue;
                                }
                            }
                            #endregion

                            #region transactions.csv
                            // Same mapping for the receipt table used by BelegeErmitteln.
                            if ((nodePath.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("transactions.csv"))
                            {
                                node = nodePath.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode xmlNode in node.ChildNodes) // immer der Nächste Datensatz
                                    {
                                        Datenfeld record = new Datenfeld();
                                        try
                                        {
                                            record.Feld = xmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e1)
                                        {
                                            e1.ToString();
                                            continue;
                                        }

                                        if (!(DictTransactions.ContainsKey(record.Feld)))
                                        {
                                            DictTransactions.Add(record.Feld, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception e)
                                {
                                    e.ToString();
                                    continue;
                                }
                            }
                            #endregion

                            #region Umsätze mit KArten
                            // Same mapping for the card payment table used by Kartenumsaetze.
                            if ((nodePath.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("payment.csv"))
                            {
                                node = nodePath.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode xmlNode in node.ChildNodes) // immer der Nächste Datensatz
                                    {
                                        Datenfeld record = new Datenfeld();
                                        try
                                        {
                                            record.Feld = xmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e1)
                                        {
                                            e1.ToString();
                                            continue;
                                        }

                                        if (!(Dict_KartenUmsatz.ContainsKey(record.Feld)))
                                        {
                                            Dict_KartenUmsatz.Add(record.Feld, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception e)
                                {
                                    e.ToString();
                                    continue;
                                }
                            }
                            #endregion
                        }
                    }
                    catch (Exception ex)
                    {
                        // A load or parse error shows this message. All maps are then emptied, so
                        // the later steps find no columns and produce no postings.
                        thirdPartyProvidersImport.Dict_Sachkonten.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        DictTransactions.Clear();
                        Dict_KartenUmsatz.Clear();
                        MessageBox.Show(ex.Message + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\n" +
                            "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                            "Index.xml",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                        "DatenfelderErmitteln",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Hand);
                }

                Files_DatenPfad.Clear();
            }
        }

        /// <summary>
        /// Reads transactions.csv into DictBelege. A row is skipped when its BON_NAME is
        /// "anfangsbestand", when its BON_TYP is anything but "beleg", or when its gross amount is
        /// zero; each filter applies only if that column is listed in index.xml. The key joins
        /// register, BON_ID and Z_NR. For example register 3, BON_ID "1046 - 1" and Z_NR 12 give
        /// "3_1046 - 1_12", and Buchungssaetze builds the same key to find the receipt.
        /// </summary>
        private void BelegeErmitteln(string pathBelege, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // A new map is made for each call, so receipts from an earlier run do not count.
            DictBelege = new Dictionary<string, Buchung>();


            // German number format is used for amounts: "1.234,56" reads as 1234.56, and a comma
            // is the decimal separator.
            var cultureAUT = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Data = Faktoren.PrepareData(path: pathBelege,
                                                        delimiters: new String[] { ";" },
                                                        encoding: encoding);

            // i is the 1-based data row number reported to ErrorResult. It is increased before the
            // filters, so skipped rows are counted too.
            int i = 0;
            foreach (string[] readFieldsArray in Data.Skip(1))
            {
                Buchung buchung = new Buchung();
                string Z_KASSE_ID = string.Empty;
                string KST1 = string.Empty;
                string KST2 = string.Empty;

                i++;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The comparison is done after removing quotes and lowering the case, so
                    // "Anfangsbestand" is also skipped.
                    if (DictTransactions.TryGetValue("BON_NAME", out int value))
                    {   // "anfangsbestand" raus filtern
                        string test = (readFieldsArray[value].Replace("\"", "") ?? "").ToLower();
                        if (test.Equals("anfangsbestand"))
                        {
                            continue;
                        }
                    }

                    if (DictTransactions.TryGetValue("BON_TYP", out value))
                    {   // nur Belege importieren
                        string test = (readFieldsArray[value].Replace("\"", "") ?? "").ToLower();
                        if (test.Equals("beleg") == false)
                        {
                            continue;
                        }
                    }

                    if (DictTransactions.TryGetValue("Z_KASSE_ID", out value))
                    {   // 1. Sortierkriterium (Kasse)
                        Z_KASSE_ID = readFieldsArray[value].Replace("\"", "");
                    }

                    if (DictTransactions.TryGetValue("BON_ID", out value))
                    {   // 2. Sortierkriterium (Beleg) "1046 - 1"
                        buchung.BELEGNR = readFieldsArray[value].Replace("\"", "");
                    }

                    if (DictTransactions.TryGetValue("Z_NR", out value))
                    {   // 3. Sortierkriterium (Buchungstext)
                        buchung.BUCHUNGSTEXT = readFieldsArray[value].Replace("\"", "").Replace(";", "-");
                    }

                    if (DictTransactions.TryGetValue("BEDIENER_NAME", out value))
                    {
                        // The operator name is kept only so that Buchungssaetze can append it to
                        // the posting text.
                        buchung.BU_FREIESFELD1 = readFieldsArray[value].Replace("\"", "").Replace(";", "-");
                    }

                    if (DictTransactions.TryGetValue("UMS_BRUTTO", out value))
                    {   // Bruttobetrag Brutto
                        // The amount is rounded to two decimals. A value that cannot be parsed
                        // throws and goes to the row error handling below.
                        buchung.BETRAG = Math.Round(
                            Convert.ToDouble(readFieldsArray[value].Replace("\"", ""), cultureAUT), 2);
                    }

                    // Rows with a zero gross amount are dropped and never become a receipt key.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    buchung.SortNumber = Z_KASSE_ID + "_" + buchung.BELEGNR + "_" + buchung.BUCHUNGSTEXT;

                    // If several rows share a key, the first row is kept and the others are
                    // ignored.
                    if (!(DictBelege.ContainsKey(buchung.SortNumber)))
                    {
                        DictBelege.Add(buchung.SortNumber, buchung);
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult receives the exception and the row number. OK moves on to the
                    // next row. Any other answer ends the method and leaves DictBelege with the
                    // rows read so far.
                    if (buchung.ErrorResult(e, i).ToString() == DialogResult.OK.ToString())
                    {
                        continue;
                    }
                    else
                    {
                        return; // Abbruch der Funktion
                    }
                }
            }
            Data.Clear();
        }

        /// <summary>
        /// Builds accounts and postings from transactions_vat.csv, for SKR 3 or 4 only. The first
        /// pass adds the 7 %, 19 % and 0 % revenue accounts and one transit account per register
        /// found in the first column, and stores each register's account in Dict_Kassen_Konten. The
        /// second pass turns each VAT line into a posting from the register account to the revenue
        /// account chosen by its tax key. A line is kept only when its receipt key exists in
        /// DictBelege.
        /// </summary>
        private void Buchungssaetze(string pathKassenstamm, string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var cultureAUT = CultureInfo.CreateSpecificCulture("de-DE");

            if (faktoren.Skr_Neu.Equals("3") || faktoren.Skr_Neu.Equals("4"))
            {
                List<string[]> Data = Faktoren.PrepareData(path: pathBuchungen,
                                                        delimiters: new String[] { ";" },
                                                        encoding: encoding);

                int i = 0;
                #region Alle Konten auflösen
                // Skr_Faktor is 10 to the power of (account length minus 4), which turns the
                // four-digit base numbers into the configured length. Length 6 gives 100, so 8400
                // becomes 840000. Lengths outside 4 to 15 keep the factor 1.
                long Skr_Faktor = 1;

                if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(4))
                {
                    Skr_Faktor = 1;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(5))
                {
                    Skr_Faktor = 10;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(6))
                {
                    Skr_Faktor = 100;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(7))
                {
                    Skr_Faktor = 1000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(8))
                {
                    Skr_Faktor = 10000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(9))
                {
                    Skr_Faktor = 100000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(10))
                {
                    Skr_Faktor = 1000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(11))
                {
                    Skr_Faktor = 10000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(12))
                {
                    Skr_Faktor = 100000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(13))
                {
                    Skr_Faktor = 1000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(14))
                {
                    Skr_Faktor = 10000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(15))
                {
                    Skr_Faktor = 100000000000;
                }

                // These are the SKR03 base numbers; the block below replaces them with the SKR04
                // ones. The first number serves as the starting point for the per-register
                // accounts.
                long Neu_Skr_VerrechnungsKonto_19Prozent = 1360 * Skr_Faktor;
                long Sl_19Prozent = 8400 * Skr_Faktor;
                long Sl_7Prozent = 8300 * Skr_Faktor;
                long Sl_SL_0Prozent = 8000 * Skr_Faktor;
                if (faktoren.Skr_Neu.Equals("4"))
                {
                    Neu_Skr_VerrechnungsKonto_19Prozent = 1460 * Skr_Faktor;
                    Sl_19Prozent = 4400 * Skr_Faktor;
                    Sl_7Prozent = 4300 * Skr_Faktor;
                    Sl_SL_0Prozent = 4000 * Skr_Faktor;
                }

                Sachkonto sachkonto = new Sachkonto();


                // Hauptkonten als Pseudo anlegen

                sachkonto = new Sachkonto();
                // The account number doubles as the old account number, and each account is valid
                // from the fiscal year start. Every call adds these three accounts to the list
                // again.
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = Sl_7Prozent.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Umsatz_Ermaessigt "; // 7%
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);


                sachkonto = new Sachkonto();
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = Sl_19Prozent.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Umsatz_Regelsatz "; // 19%
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                sachkonto = new Sachkonto();
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = Sl_SL_0Prozent.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Umsatz_Frei "; // 0%
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);


                // PrepareData returning no rows at all ends the method with a message before any
                // posting is made. A file with only a header passes this check but creates no
                // register accounts.
                if (Data.Count > 0)
                {
                    long Neu_Skr_VerrechnungsKonto_Basis = Neu_Skr_VerrechnungsKonto_19Prozent;
                    // Alle betriebskonen anlegen

                    foreach (string[] readFieldsArray in Data.Skip(1))
                    {
                        // The register id is taken from the first column by position, not through
                        // the index.xml map.
                        string Z_KASSE_IDDtemp = readFieldsArray[0];

                        if (!(Dict_Kassen_Konten.ContainsKey(Z_KASSE_IDDtemp)))
                        {
                            sachkonto = new Sachkonto();
                            // Each new register adds the running count i to the base number.
                            // With SKR03 and length 4, the first four registers get 1360, 1361,
                            // 1362 and 1363.
                            Neu_Skr_VerrechnungsKonto_19Prozent = Neu_Skr_VerrechnungsKonto_Basis + i;

                            sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            sachkonto.AltKonto = Neu_Skr_VerrechnungsKonto_19Prozent.ToString();
                            sachkonto.KONTO = Neu_Skr_VerrechnungsKonto_19Prozent.ToString();
                            sachkonto.KURZBEZ = "Geldtransit " + i.ToString();
                            sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                            // Every data row is visited, but each register gets an account only on
                            // its first appearance.
                            Dict_Kassen_Konten.Add(Z_KASSE_IDDtemp, Neu_Skr_VerrechnungsKonto_19Prozent);
                            i++;
                        }
                    }
                    Data.Clear();

                    // Sorting converts every KONTO in the list to a long, so all entries already
                    // in the list must be numeric or this line throws.
                    thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
                }
                else
                {
                    MessageBox.Show("Kein Kassenstamm gefunden",
                                    "Hinweis",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Hand);
                    return;
                }
                #endregion




                // The file is read again, because the first pass cleared Data.
                Data = Faktoren.PrepareData(path: pathBuchungen,
                                       delimiters: new String[] { ";" },
                                       encoding: encoding);



                // From here on i counts data rows for ErrorResult, starting at 1.
                i = 0;
                foreach (string[] readFieldsArray in Data.Skip(1))
                {
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    string Z_KASSE_ID = string.Empty;
                    double UST_Betrag = 0;

                    i++;
                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;


                        // -------------------------------------------------------------------- Sachkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_KASSE_ID", out int value))
                        {
                            Z_KASSE_ID = readFieldsArray[value].Replace("\"", "");

                            // Lines whose register got no account in the first pass leave AltKonto
                            // empty and are skipped.
                            if (Dict_Kassen_Konten.TryGetValue(Z_KASSE_ID, out long valueInt64))
                            {
                                buchung.AltKonto = Dict_Kassen_Konten[Z_KASSE_ID].ToString();
                            }
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                continue;
                            }

                            // 0002131 => 2131
                            if (Double.TryParse(buchung.AltKonto, out double doubleResult))
                            {
                                buchung.AltKonto = (doubleResult).ToString();
                            }


                            bool skip = false; // check
                            // Numeric accounts are normalised through Int64 before the check. A
                            // true result from SkipKonto_Check drops the line without posting it.
                            if (Double.TryParse(buchung.AltKonto, out double doubleResult1))
                            {   // Numeric
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {   // Characters
                                skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skip == true)
                            {
                                continue;
                            }

                            #region 1. Schritt Konto vorbereiten

                            // Ermitteln_Konto derives the target account from the old one using
                            // faktoren and kontenrahmen_Alt. If it marks the posting as rejected,
                            // the posting goes to the shared static notice list instead of
                            // ListeBuchung.
                            buchung.KONTO = buchung.Ermitteln_Konto(
                                                        faktoren: faktoren,
                                                        kontenrahmen_Alt: kontenrahmen_Alt,
                                                        unterkonto: unterkonto).ToString();
                            if (buchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                            #endregion
                        }
                        else
                        {
                            // Without a Z_KASSE_ID column in index.xml, every VAT line is skipped.
                            continue;
                        }
                        // --------------------------------------------------------------------
                        // ----------------------------------------------- Buchungstag
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_ERSTELLUNG", out value))
                        {
                            // The Z_ERSTELLUNG lookup only gates this block; the date itself is
                            // read from field 1. A value of the form YYYY-MM-DDThh:mm:ss gives
                            // BELEGDATUM "DD.MM.YYYY" and BUCHUNGSDATUMTAG "01.MM.YYYY", so
                            // postings fall on the first of their month. If the date does not
                            // parse, these fields stay unset and the line is still processed.
                            string[] readdate = readFieldsArray[1].Split('T')[0].Split('-');

                            if (readdate.Length == 3)
                            {
                                string Year = readdate[0];
                                string Month = readdate[1];
                                string Day = readdate[2];

                                if (DateTime.TryParse(Day + "." + Month + "." + Year, out DateTime dt))
                                {
                                    buchung.BELEGDATUM = Day + "." + Month + "." + Year;
                                    buchung.BUCHUNGSDATUMTAG = "01" + "." + Month + "." + Year;
                                    // The fiscal year month is worked out from Wj_Beginn and the
                                    // first-of-month posting date; the calendar month and year
                                    // come straight from that date.
                                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                }
                            }
                        }
                        // --------------------------------------------------------------------


                        // ----------------------------------------------- Betrag
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_BRUTTO", out value))
                        {   // Bruttobetrag Brutto
                            // The gross amount of the line is rounded to two decimals in German
                            // number format, the same as in BelegeErmitteln.
                            buchung.BETRAG = Math.Round(
                                Convert.ToDouble(readFieldsArray[value].Replace("\"", ""), cultureAUT), 2);
                        }

                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }
                        // --------------------------------------------------------------------

                        // ----------------------------------------------- UST-Betrag
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_UST", out value))
                        {
                            // The VAT amount is used only in the posting text below and does not
                            // change the amount.
                            UST_Betrag = Math.Round(
                                Convert.ToDouble(readFieldsArray[value].Replace("\"", ""), cultureAUT), 2);
                        }
                        // --------------------------------------------------------------------
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_ID", out value))
                        {
                            buchung.BELEGNR = readFieldsArray[value].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_NR", out value))
                        {
                            buchung.BUCHUNGSTEXT = readFieldsArray[value].Replace("\"", "").Replace(";", "-");
                        }

                        // Gegenkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SCHLUESSEL", out value))
                        {
                            // The tax key is parsed as a double, because Dict_SSL is keyed by
                            // double. A key whose mapped value is "3" posts to the 19 % account,
                            // "2" to the 7 % account, and "1" to the 0 % account.
                            string Ust_Schluessel = readFieldsArray[value].Replace("\"", "");

                            if (Double.TryParse(Ust_Schluessel, out double doubleResult))
                            {
                                double test = doubleResult;

                                if (kontenrahmen_Alt.Dict_SSL.ContainsKey(test))
                                {
                                    buchung.BUCHSTEUERSL = kontenrahmen_Alt.Dict_SSL[test].ToString();
                                    if (buchung.BUCHSTEUERSL.Equals("3"))
                                    {
                                        buchung.GEGENKONTO = Sl_19Prozent.ToString();
                                    }
                                    else if (buchung.BUCHSTEUERSL.Equals("2"))
                                    {
                                        buchung.GEGENKONTO = Sl_7Prozent.ToString();
                                    }
                                    else if (buchung.BUCHSTEUERSL.Equals("1"))
                                    {
                                        buchung.GEGENKONTO = Sl_SL_0Prozent.ToString();
                                    }
                                    else
                                    {
                                        // Any other mapped value sends the line to the clearing
                                        // account from faktoren, with tax code "4".
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        buchung.BUCHUNGSSL = "4";
                                    }
                                }
                                else
                                {
                                    // Keys not found in Dict_SSL, like non-numeric keys below,
                                    // also go to the clearing account. Each such key is recorded
                                    // once in Dict_SSL_Fehlende.
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BUCHUNGSSL = "4";
                                    if (!(kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(Ust_Schluessel)))
                                    {
                                        kontenrahmen_Alt.Dict_SSL_Fehlende.Add(Ust_Schluessel, "");
                                    }
                                }
                            }
                            else
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BUCHUNGSSL = "4";

                                if (!(kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(Ust_Schluessel)))
                                {
                                    kontenrahmen_Alt.Dict_SSL_Fehlende.Add(Ust_Schluessel, "");
                                }
                            }
                        }


                        // Built the same way as in BelegeErmitteln, so only lines with matching
                        // register, BON_ID and Z_NR are posted. Lines without a matching receipt
                        // are dropped without a message.
                        buchung.SortNumber = Z_KASSE_ID + "_" + buchung.BELEGNR + "_" + buchung.BUCHUNGSTEXT;

                        if (DictBelege.ContainsKey(buchung.SortNumber))
                        {
                            // Several VAT lines can share one receipt key, and each becomes its
                            // own posting with the same operator name. The VAT amount is written
                            // with two decimals in the current culture.
                            buchung.BUCHUNGSTEXT = "Z_Nr: " + buchung.BUCHUNGSTEXT +
                                " - BonId: " + buchung.BELEGNR +
                                " - UstBetragBon: " + UST_Betrag.ToString("N2") +
                                " - BedienerName: " + DictBelege[buchung.SortNumber].BU_FREIESFELD1;

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception e)
                    {
                        // Same row error handling as for the receipts: OK moves on, any other
                        // answer ends the method and keeps the postings added so far.
                        if (buchung.ErrorResult(e, i).ToString() == DialogResult.OK.ToString())
                        {
                            continue;
                        }
                        else
                        {
                            return; // Abbruch der Funktion
                        }
                    }
                }
                Data.Clear();
            }
            else
            {
                MessageBox.Show("Es wird nur der SKR03 oder SKR 04 unterstützt.",
                                "Kontenrahmen",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Posts card payments from payment.csv, for SKR 3 or 4 only. One card account is added to
        /// the account list. Each payment row is then posted from its register account, taken from
        /// Dict_Kassen_Konten, to that card account, with the amount's sign reversed. Unlike
        /// Buchungssaetze, there is no receipt match, so every row that passes the checks is
        /// posted.
        /// </summary>
        private void Kartenumsaetze(string pathKassenstamm, string pathPayment, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var cultureAUT = CultureInfo.CreateSpecificCulture("de-DE");

            if (faktoren.Skr_Neu.Equals("3") || faktoren.Skr_Neu.Equals("4"))
            {
                List<string[]> Data = Faktoren.PrepareData(path: pathPayment,
                                                        delimiters: new String[] { ";" },
                                                        encoding: encoding);


                #region Alle Konten auflösen
                // Same length scaling as in Buchungssaetze: 10 to the power of (length minus 4),
                // so length 5 gives 10.
                long Skr_Faktor = 1;

                if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(4))
                {
                    Skr_Faktor = 1;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(5))
                {
                    Skr_Faktor = 10;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(6))
                {
                    Skr_Faktor = 100;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(7))
                {
                    Skr_Faktor = 1000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(8))
                {
                    Skr_Faktor = 10000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(9))
                {
                    Skr_Faktor = 100000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(10))
                {
                    Skr_Faktor = 1000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(11))
                {
                    Skr_Faktor = 10000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(12))
                {
                    Skr_Faktor = 100000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(13))
                {
                    Skr_Faktor = 1000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(14))
                {
                    Skr_Faktor = 10000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(15))
                {
                    Skr_Faktor = 100000000000;
                }


                // Sachkonto + Gegenkonto
                long Gegenkonto = 1365 * Skr_Faktor;
                // SKR04 uses 1465 instead of 1365, scaled by the same factor.
                if (faktoren.Skr_Neu.Equals("4"))
                {
                    Gegenkonto = 1465 * Skr_Faktor;
                }
                // Hauptkonten als Pseudo anlegen

                Sachkonto sachkonto = new Sachkonto();
                sachkonto = new Sachkonto();
                // The card account is added on every call, dated at the fiscal year start, with
                // the number as its old account number.
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = Gegenkonto.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Kartenumsatz";
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                // An empty payment file ends the method after the card account has been added,
                // without sorting the list.
                if (Data.Count > 0)
                {
                    // The same numeric sort as in Buchungssaetze, so every KONTO in the list must
                    // parse as a long.
                    thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
                }
                else
                {
                    MessageBox.Show("Kein Kassenstamm gefunden",
                                    "Hinweis",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Hand);
                    return;
                }
                #endregion

                // The file is read again before the posting pass.
                Data = Faktoren.PrepareData(path: pathPayment,
                                    delimiters: new String[] { ";" },
                                    encoding: encoding);

                int i = 0;
                foreach (string[] readFieldsArray in Data.Skip(1))
                {
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    string Z_KASSE_ID = string.Empty;

                    i++;
                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;


                        // -------------------------------------------------------------------- Sachkonto
                        if (Dict_KartenUmsatz.TryGetValue("Z_KASSE_ID", out int value))
                        {
                            // Payments whose register has no entry in Dict_Kassen_Konten are
                            // skipped. If transactions_vat.csv was not processed in this run, no
                            // card payment is posted.
                            string kasseID = readFieldsArray[value].Replace("\"", "");

                            if (Dict_Kassen_Konten.TryGetValue(kasseID, out long valueInt64))
                            {
                                buchung.AltKonto = Dict_Kassen_Konten[kasseID].ToString();
                            }
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                continue;
                            }

                            // 0002131 => 2131
                            if (Double.TryParse(buchung.AltKonto, out double doubleResult))
                            {
                                buchung.AltKonto = (doubleResult).ToString();
                            }


                            bool skip = false; // check
                            // Same account normalising, skip check and rejection handling as in
                            // Buchungssaetze.
                            if (Double.TryParse(buchung.AltKonto, out double doubleResult1))
                            {   // Numeric
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {   // Characters
                                skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skip == true)
                            {
                                continue;
                            }

                            #region 1. Schritt Konto vorbereiten

                            buchung.KONTO = buchung.Ermitteln_Konto(
                                                        faktoren: faktoren,
                                                        kontenrahmen_Alt: kontenrahmen_Alt,
                                                        unterkonto: unterkonto).ToString();
                            if (buchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                            #endregion
                        }
                        else
                        {
                            continue;
                        }
                        // --------------------------------------------------------------------
                        // ----------------------------------------------- Buchungstag
                        if (Dict_KartenUmsatz.TryGetValue("Z_ERSTELLUNG", out value))
                        {
                            // Same date handling as in Buchungssaetze: field 1 gives the document
                            // date, and the first of its month becomes the posting date.
                            string[] readdate = readFieldsArray[1].Split('T')[0].Split('-');

                            if (readdate.Length == 3)
                            {
                                string Year = readdate[0];
                                string Month = readdate[1];
                                string Day = readdate[2];

                                if (DateTime.TryParse(Day + "." + Month + "." + Year, out DateTime dt))
                                {
                                    buchung.BELEGDATUM = Day + "." + Month + "." + Year;
                                    buchung.BUCHUNGSDATUMTAG = "01" + "." + Month + "." + Year;
                                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                }
                            }
                        }
                        // --------------------------------------------------------------------


                        // ----------------------------------------------- Betrag
                        if (Dict_KartenUmsatz.TryGetValue("Z_ZAHLART_BETRAG", out value))
                        {
                            // The sign is reversed, so a card payment of "25,00" becomes -25 on
                            // the register account. A zero amount skips the row below.
                            buchung.BETRAG = (Math.Round(
                                Convert.ToDouble(readFieldsArray[value].Replace("\"", ""), cultureAUT), 2)) * -1;
                        }

                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }
                        // --------------------------------------------------------------------

                        if (Dict_KartenUmsatz.TryGetValue("ZAHLART_NAME", out value))
                        {
                            // The payment method name is stored as the document number.
                            buchung.BELEGNR = readFieldsArray[value].Replace("\"", "");
                        }

                        if (Dict_KartenUmsatz.TryGetValue("Z_NR", out value))
                        {
                            buchung.BUCHUNGSTEXT = readFieldsArray[value].Replace("\"", "").Replace(";", "-");
                        }

                        // Gegenkonto
                        buchung.GEGENKONTO = Gegenkonto.ToString();

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    catch (Exception e)
                    {
                        // Same row error handling: OK moves on, any other answer ends the method
                        // and keeps the postings added so far.
                        if (buchung.ErrorResult(e, i).ToString() == DialogResult.OK.ToString())
                        {
                            continue;
                        }
                        else
                        {
                            return; // Abbruch der Funktion
                        }
                    }
                }
                Data.Clear();
            }
            else
            {
                MessageBox.Show("Es wird nur der SKR03 oder SKR 04 unterstützt.",
                                "Kontenrahmen",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
            }
        }
        #endregion

        #endregion
    }
}
