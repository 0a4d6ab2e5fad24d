/*
 * Reads a fixed set of semicolon-separated export files plus index.xml and turns them into a
 * client record, master data, postings, yearly balances and open items for the import. CanConvert
 * and SetControls decide whether this provider applies to a folder or a chosen name.
 * MandantenstammAusWirtschaftsjahr builds the client record from index.xml, the general-ledger
 * balance list and the debtor and creditor master files. DatenEinlesen finds the CSV files under
 * faktoren.Path_Import and calls the private readers in a fixed order: master data, then postings,
 * then balances, then open items. Every reader appends to lists on the ThirdPartyProvidersImport
 * passed in, takes ranges, multipliers and dates from faktoren, and converts account numbers
 * through kontenrahmen_Alt. A reader that hits an exception on a row lets ErrorResult decide
 * whether to skip that row or stop the reader.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. Most members return fixed values. The only settable state is
    /// Automatically, Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding. Everything
    /// that is read from the export goes into the ThirdPartyProvidersImport object or the
    /// Mandantenstamm record that the caller passes in or receives, and none of it is kept in
    /// fields of this class.
    /// </summary>
    class Ecaros : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed text reported to the caller. Postings that have no counter-account in the export,
        /// and all monthly postings built from the balance lists, are set against
        /// faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; }

        /// <summary>
        /// Starts as false on each new instance, and the setter lets the caller change it. The
        /// readers below give every posting they build from a balance list the booking circle 0.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; } = false;

        /// <summary>
        /// Fixed to true. The posting reader in this class fills the cost-centre fields KOST1 and
        /// KOST2, and their G-copies, from columns 4 and 8 of the posting files.
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }

        /// <summary>
        /// Fixed to false. No tax key column is read from any of the posting files in this class.
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Reported as disabled and unchecked. DatenEinlesen checks no flag for this option and
        /// reads no file for it.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Enabled and checked. DatenEinlesen picks up the account statement and both posting files
        /// only when faktoren.Chk_Buchungen is set, so this one flag covers all three of them.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        /// <summary>
        /// Enabled and checked. DatenEinlesen picks up the debtor master file only when
        /// faktoren.Chk_Debitoren is set, and the Debitoren reader runs only when that file was
        /// found.
        /// </summary>
        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        /// <summary>
        /// Enabled and checked. DatenEinlesen tests no separate faktoren flag for this option.
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        /// <summary>
        /// Enabled and checked. CanConvert does not require the creditor master file, so a folder
        /// without it is still recognised. Kreditoren then simply does not run.
        /// </summary>
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// Returns a checked state together with a disabled state, so this pair reports the option
        /// as on without offering a change.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        /// <summary>
        /// Reported as disabled and unchecked. DatenEinlesen still reads both open-item lists
        /// whenever faktoren.Chk_OpListen is set, because it tests only that flag.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        /// <summary>
        /// Enabled and checked. Either faktoren.Chk_Sachkonten or faktoren.Chk_Saldenlisten makes
        /// DatenEinlesen pick up the general-ledger balance list. That list is the source of the
        /// general-ledger master data as well as of the balances.
        /// </summary>
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }

        /// <summary>
        /// Enabled and checked. faktoren.Chk_Saldenlisten alone decides whether the
        /// personal-account balance list is read. It also picks up the general-ledger balance list.
        /// </summary>
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// Fixed to false. No document files are located or read in this class.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// Fixed to true. Buchungen fills BU_FREIESFELD1 with the old counter-account, and
        /// BU_FREIESFELD2 and BU_FREIESFELD3 with columns 18 and 19 of the posting files.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        /// <summary>
        /// Fixed to true. Before converting an account, Buchungen and both balance-list posting
        /// readers pass the old account number of each row to kontenrahmen_Alt.SkipKonto_Check and
        /// drop the row when it returns true.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// Every prefix option is reported as off and not available, and both prefix values below
        /// are 0. The readers in this class do not apply any prefix to account numbers.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Returns ToString of this instance. Without an override that is the full type name,
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Ecaros". Split('.').Last() on it
        /// gives "Ecaros", which is stored as the provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Recognises the export only when all four marker files are present. The names are
        /// compared in lower case against the file name alone, so the folder does not matter. The
        /// creditor master file is not required here, because it is optional in the later steps.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The four required names are written in lower case so that they can be compared with
            // the lower-cased file names below. Any change here must stay in lower case, or it
            // will never match.
            string fileName1 = "debitorenstammdaten.csv";
            string fileName2 = "kontoblattbuchungen.csv";
            string fileName3 = "monatsverkehrszahlen sachkonten.csv";
            string fileName4 = "index.xml";
            // One flag per required name. A flag can only turn true, so duplicates, extra files
            // and the order of the list do not change the result.
            bool b1 = false, b2 = false, b3 = false, b4 = false;
            // The loop checks every entry and does not stop early. An empty sequence leaves all
            // four flags false, so the method returns false.
            foreach (string fileName in FremdanbieterInfos)
            {
                // FileInfo is used only to split the name from the path. The constructor does not
                // require the file to exist, so plain path strings work.
                FileInfo file = new FileInfo(fileName);
                // ToLower uses the current culture. For example, "KontoblattBuchungen.CSV" becomes
                // "kontoblattbuchungen.csv" and sets b2.
                if (file.Name.ToLower().Equals(fileName2))
                    b2 = true;
                if (file.Name.ToLower().Equals(fileName1))
                    b1 = true;
                if (file.Name.ToLower().Equals(fileName3))
                    b3 = true;
                if (file.Name.ToLower().Equals(fileName4))
                    b4 = true;
            }
            // Example: index.xml, the debtor master file, the account statement and the
            // general-ledger balance list together return true. Remove any one of them and the
            // result is false, whatever other files are present.
            return (b1 && b2 && b3 && b4);
        }

        /// <summary>
        /// Returns a new list on every call, holding the single lower-case name that SetControls
        /// compares against.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "ecaros" };
        }

        /// <summary>
        /// Returns true only when ProviderName exactly matches a name from EmbeddedProvider. The
        /// comparison is case-sensitive.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // Stays false unless a name matches exactly.
            bool b = false;
            EmbeddedProvider();
            // Example: "ecaros" returns true, while "Ecaros" and " ecaros" return false, because
            // == compares the characters exactly.
            foreach (string name in EmbeddedProvider())
            {
                if (name == ProviderName)
                {
                    b = true;
                    // Leaves the loop at the first match. With a one-name list, the loop runs at
                    // most once.
                    break;
                }
            }
            return b;
        }

        /// <summary>
        /// Builds the client record for one financial year. It reads the client name and street
        /// from index.xml, derives the account-frame parameters from the general-ledger balance
        /// list, and checks the account lengths of debtors and creditors. A failed check returns a
        /// record with an empty Mandantennummer and Result false.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse is used only on the manual path: once to check the folder and once to report
            // a failed check.
            Analyse analyse = new Analyse();
            // Exactly one record is added to this list before each return shown below, so the
            // caller gets a single-element list.
            List<Mandantenstamm> ListeRueckgabe = new List<Mandantenstamm>();
            FileInfo fileinfo;
            // This single record collects everything derived below, and it is the object the
            // caller receives in the list.
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // With "manuell", Analyse checks the folder and writes the outcome into
            // mandantenstamm.Result. With any other value the folder counts as accepted and Result
            // is set to true directly.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            // On a rejected manual check, the method returns here only when ErrorResult yields
            // "OK". Otherwise it goes on to the stored-record lookup at the end, with Result still
            // false.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // An empty Mandantennummer is the marker this method uses on each rejected
                    // path, here and after the year and length checks below.
                    mandantenstamm.Mandantennummer = string.Empty;
                    ListeRueckgabe.Add(mandantenstamm);
                    return ListeRueckgabe;
                }
            }
            else
            {
                List<string> list = new List<string>();
                // The export folder must hold exactly one financial year. A second copy of the
                // general-ledger balance list anywhere below PathZeitraum means several years are
                // present, so the record is rejected.
                list = Directory.EnumerateFiles(PathZeitraum, "monatsverkehrszahlen sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                // Example: copies of the balance list in two subfolders give Count 2. The method
                // then returns at once and does not read index.xml or any CSV file.
                if (list.Count > 1)
                {
                    (mandantenstamm.Error_AnzahlJahre_Result(list.Count, NameDerKlasse.Split('.').Last())).ToString();
                    list.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    // Result is forced to false. On the automatic path it had just been set to
                    // true, so the caller still sees the rejection.
                    mandantenstamm.Result = false;
                    ListeRueckgabe.Add(mandantenstamm);
                    return ListeRueckgabe;
                }
                // Errors while reading index.xml are only shown to the user. The record then has
                // no name or street, but the parameter block below still runs.
                try
                {
                    // Every index.xml below PathZeitraum is read in turn. Values from a later file
                    // overwrite those from an earlier one.
                    foreach (string fileindex in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(fileindex);
                        string directoryName = fileinfo.Directory.Name;
                        List<string> DataSupplier = new List<string>();
                        XmlDocument Userinfoxml = new XmlDocument();
                        // With a null resolver, external entities and DTDs referenced by index.xml
                        // are not fetched.
                        Userinfoxml.XmlResolver = null;
                        Userinfoxml.Load(fileinfo.FullName);
                        // GetElementsByTagName searches all descendants, so DataSupplier elements
                        // at any depth are collected in document order.
                        XmlNodeList xnldata = Userinfoxml.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int j = 0; j < xnldata.Count; j++)
                            DataSupplier.Add(xnldata[j].InnerXml.Replace("/", ""));
                        for (int i = 0; i < DataSupplier.Count; i++)
                        {
                            // Worked example: "<Name>Haus A</Name><ResultActionLocation>Weg
                            // 1</ResultActionLocation>" becomes "<Name>Haus
                            // A<Name><ResultActionLocation>Weg 1<ResultActionLocation>". Splitting
                            // that gives ["", "Haus A", "", "Weg 1", ""], so index 1 holds the
                            // name and index 3 holds the street. When there are several
                            // DataSupplier entries, the last one overwrites the earlier ones.
                            string[] StrData = DataSupplier[i].Split(new String[] { "<Name>", "<ResultActionLocation>", "<Comment>" }, StringSplitOptions.None);
                            // InnerXml keeps "&" escaped as "&amp;", and the escaped form is
                            // replaced by the word "und".
                            mandantenstamm.Name1 = StrData[1].Replace("&amp;", "und");
                            // The short name takes the same text as Name1.
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                            mandantenstamm.Strasse = StrData[3].Replace("&amp;", "und");
                            // PathOriginalFibu is the folder that holds the index.xml just read,
                            // which may lie below PathZeitraum.
                            mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName;
                            // Sets Provider to "Ecaros", the last dot-separated part of the full
                            // type name.
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception exception)
                {
                    // The user is only informed, and the method carries on with whatever fields
                    // were already set.
                    MessageBox.Show(exception.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #region SkrParameter
                // Any exception in this block, for example a non-numeric account number or a row
                // with a single column, shows a message and skips the rest of the block, including
                // the length check. The record then goes on to the stored-record step with Result
                // as it stood.
                try
                {
                    // These lists hold file paths, file lines and length values for this block
                    // only, and they are cleared at its end.
                    List<string> clistDatei = new List<string>();
                    List<string> stringsSachkontenDatei = new List<string>();
                    List<string> clistDebDatei = new List<string>();
                    List<string> stringsDebDatei = new List<string>();
                    List<string> clistKredDatei = new List<string>();
                    List<string> stringsKredDatei = new List<string>();
                    List<int> int2025 = new List<int>();
                    List<int> int2025beide = new List<int>();
                    List<int> int2025beide_min = new List<int>();
                    // Each account is found by the first row whose label in column 1 begins with
                    // the given text, compared in lower case and without quotes. Its account
                    // number is then taken from column 0. Row 0 is the header and is skipped.
                    clistDatei = Directory.EnumerateFiles(PathZeitraum, "monatsverkehrszahlen sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    // Without a balance list, SkrParameter is not called and the length check
                    // below works with whatever the record already holds.
                    if (clistDatei.Count > 0)
                    {
                        // FirstColumn is the label column (1) and columnShifter the account-number
                        // column (0).
                        int FirstColumn = 1;
                        int columnShifter = 0;
                        // Each value starts empty so that a label that is never found reaches
                        // SkrParameter as an empty string.
                        string bank = string.Empty;
                        string debitors = string.Empty;
                        string GeldTransit = string.Empty;
                        string cash = string.Empty;
                        string EDV = string.Empty;
                        string startingbalances = string.Empty;
                        string creditors = string.Empty;
                        // Read with the class encoding, so umlauts in the file, such as in
                        // "Saldenvorträge", become the same characters as in the search texts
                        // below.
                        stringsSachkontenDatei = File.ReadAllLines(clistDatei[0], encoding)
                        .ToList();
                        // Each of the seven loops splits the rows again. A row with only one
                        // column throws at ElementAt(1) and ends the whole block.
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // Example: the label "\"Bank 1\"" loses its quotes, becomes "bank 1"
                            // and matches "bank". A label such as "Bankgebühren" also starts with
                            // "bank" and is taken if it comes first.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                bank = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                // Going through Int64 and back removes leading zeros, so "01200"
                                // becomes "1200". A non-numeric value throws, and the exception
                                // leaves this whole parameter block.
                                bank = Convert.ToString(Convert.ToInt64(bank));
                                break;
                            }
                        }
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // "forderungen aus" matches any label that begins with these two
                            // words. The account number found becomes the debitors value.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                debitors = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                // Same normalisation as for the bank account: "01400" becomes
                                // "1400".
                                debitors = Convert.ToString(Convert.ToInt64(debitors));
                                break;
                            }
                        }
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // Matches labels that begin with "geldtransit", whatever follows.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                GeldTransit = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                GeldTransit = Convert.ToString(Convert.ToInt64(GeldTransit));
                                break;
                            }
                        }
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // "kasse" matches any label that begins with those five letters. The
                            // first such row in the file wins.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                cash = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                cash = Convert.ToString(Convert.ToInt64(cash));
                                break;
                            }
                        }
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // Matches labels that begin with "edv". The number found is passed on
                            // as EDV.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDV = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                EDV = Convert.ToString(Convert.ToInt64(EDV));
                                break;
                            }
                        }
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // The search text includes "ä", a comma and a space. The label must
                            // match character for character up to that point.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                startingbalances = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                // Leading zeros are dropped here too, so "09000" becomes "9000".
                                startingbalances = Convert.ToString(Convert.ToInt64(startingbalances));
                                break;
                            }
                        }
                        for (int i = 1; i < stringsSachkontenDatei.Count; i++)
                        {
                            // Labels that begin with "verbindlichkeiten aus" give the creditors
                            // value.
                            if (stringsSachkontenDatei[i].Split(';').ElementAt(FirstColumn).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                creditors = stringsSachkontenDatei[i].Split(';').ElementAt(columnShifter).Replace("\"", string.Empty);
                                creditors = Convert.ToString(Convert.ToInt64(creditors));
                                break;
                            }
                        }
                        // Any account whose label is not found is passed on as an empty string.
                        mandantenstamm.SkrParameter(mandantenstamm, bank, debitors, GeldTransit, cash, EDV, startingbalances, creditors);
                    }
                    // Art_Laenge_Sachkonten becomes "ermittelt" only when LaengeSachkonten holds
                    // text at this point. Otherwise it keeps its previous value.
                    if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                    {
                        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    // Only the first debtor master file found is read, even if several exist below
                    // PathZeitraum.
                    clistDebDatei = Directory.EnumerateFiles(PathZeitraum, "debitorenstammdaten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (clistDebDatei.Count > 0)
                    {
                        // Read with File.ReadAllLines and the class encoding. Each line is split
                        // on ";" in the loop below.
                        stringsDebDatei = File.ReadAllLines(clistDebDatei[0], encoding)
                        .ToList();
                        // Collects the length of every debtor account number after normalisation.
                        // For example, "010001" parses to 10001 and counts as length 5.
                        foreach (var line in stringsDebDatei.Skip(1))
                        {
                            // Column 0 holds the account number. Quotes are removed before the
                            // number is parsed.
                            string alt_konto = line.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double alt_Konto;
                            // Text that does not parse, such as "D-100", keeps its text, and its
                            // length of 5 is collected.
                            if (double.TryParse(alt_konto, out alt_Konto))
                            {
                                alt_konto = alt_Konto.ToString();
                            }
                            // int2025 holds debtor lengths only, int2025beide holds debtor and
                            // creditor lengths, and int2025beide_min holds creditor lengths only.
                            // Personen_Laengen expects the lists in exactly this order.
                            int2025.Add(alt_konto.Length);
                            int2025beide.Add(alt_konto.Length);
                        }
                    }

                    // The creditor master file is optional. Without it, only debtor lengths reach
                    // int2025beide, and int2025beide_min stays empty.
                    clistKredDatei = Directory.EnumerateFiles(PathZeitraum, "kreditorenstammdaten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (clistKredDatei.Count > 0)
                    {
                        stringsKredDatei = File.ReadAllLines(clistKredDatei[0], encoding)
                        .ToList();
                        // Row 0 is skipped as the header, as in the debtor loop.
                        foreach (var line in stringsKredDatei.Skip(1))
                        {
                            string alt_konto = line.Split(';').ElementAt(0).Replace("\"", string.Empty);

                            double alt_Konto;
                            // double.TryParse follows the current culture. A value that does not
                            // parse keeps its original text and its original length.
                            if (double.TryParse(alt_konto, out alt_Konto))
                            {
                                alt_konto = alt_Konto.ToString();
                            }
                            // Example: creditor "70001" adds 5 to both int2025beide and
                            // int2025beide_min.
                            int2025beide.Add(alt_konto.Length);
                            int2025beide_min.Add(alt_konto.Length);
                        }
                    }
                    // Personen_Laengen gets the record and the three length lists. The check right
                    // after reads mandantenstamm.Result, so the outcome of this call decides
                    // whether the method returns early.
                    mandantenstamm.Personen_Laengen(mandantenstamm, int2025, int2025beide_min, int2025beide);
                    if (!mandantenstamm.Result)
                    {
                        // Returning here skips the stored-record step, so dtb_mandant2.csv cannot
                        // override a failed length check.
                        mandantenstamm.Mandantennummer = string.Empty;
                        ListeRueckgabe.Add(mandantenstamm);
                        return ListeRueckgabe;
                    }
                    // The lists are local to this block. Clearing them releases the file contents
                    // before the stored-record step.
                    int2025.Clear();
                    int2025beide_min.Clear();
                    int2025beide.Clear();
                    clistKredDatei.Clear();
                    stringsDebDatei.Clear();
                    stringsKredDatei.Clear();
                    clistDebDatei.Clear();
                    clistDatei.Clear();
                    stringsSachkontenDatei.Clear();
                }
                catch (Exception exception)
                {
                    // Only informs the user. The record is still passed to the stored-record step
                    // and returned.
                    MessageBox.Show(exception.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion
            }
            // A stored client record, if present, is applied last and can override the values
            // derived above.
            List<string> clist = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (clist.Count > 0)
            {
                // The whole list of matches is handed over, and how several matches are treated is
                // left to MandantenstammGespeichert.
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, clist);
            }
            // The single record is returned in a one-element list, as on every other path.
            ListeRueckgabe.Add(mandantenstamm);
            return ListeRueckgabe;
        }

        /// <summary>
        /// Single entry point for the import. Every file under Path_Import is matched by its
        /// lower-cased name alone, so folder depth does not matter, and a file is only picked up
        /// when its checkbox in faktoren is set. If the same name occurs twice, the last file
        /// enumerated wins.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fileinfo;
            // An empty path means the file was not found or its option was off. Each reader below
            // runs only for a non-empty path.
            string path_Debitoren = string.Empty;
            string path_Kreditoren = string.Empty;
            string path_SachkontenSaldenliste = string.Empty;
            string path_DebitorenBuchungen = string.Empty;
            string path_KreditorenBuchungen = string.Empty;
            string path_Kontoblattbuchungen = string.Empty;
            string path_SaldenlisteSachkonten = string.Empty;
            string path_SaldenlistePersonen = string.Empty;
            string path_OpListeDebitoren = string.Empty;
            string path_OpListeKreditoren = string.Empty;

            // Only "*.csv" files are enumerated, so index.xml plays no part in the import itself.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fileinfo = new FileInfo(file);
                // Lower-casing lets the names match however the export capitalises them. For
                // example, "OP-Listen Debitoren.csv" becomes "op-listen debitoren.csv".
                string name = fileinfo.Name.ToLower();
                // The general-ledger balance list feeds three readers: general-ledger master data,
                // balance-list postings and yearly balances.
                if (name.Equals("monatsverkehrszahlen sachkonten.csv"))
                {
                    // Either flag picks the file up, and both path variables get the same path.
                    // With only Saldenlisten set, general-ledger master data is therefore still
                    // imported.
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Saldenlisten)
                    {
                        path_SachkontenSaldenliste = fileinfo.FullName;
                        path_SaldenlisteSachkonten = fileinfo.FullName;
                    }
                }
                else if (name.Equals("debitorenstammdaten.csv"))
                {
                    // Without Chk_Debitoren the debtor master file is ignored, even though
                    // CanConvert requires it to exist.
                    if (faktoren.Chk_Debitoren)
                        path_Debitoren = fileinfo.FullName;
                }
                else if (name.Equals("kreditorenstammdaten.csv"))
                {
                    // The creditor master file is picked up only with Chk_Kreditoren. Without it,
                    // Kreditoren does not run.
                    if (faktoren.Chk_Kreditoren)
                        path_Kreditoren = fileinfo.FullName;
                }
                else if (name.Equals("debitorenbuchungen.csv"))
                {
                    // One flag, Chk_Buchungen, controls this file and the two posting files below.
                    if (faktoren.Chk_Buchungen)
                        path_DebitorenBuchungen = fileinfo.FullName;
                }
                else if (name.Equals("kreditorenbuchungen.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                        path_KreditorenBuchungen = fileinfo.FullName;
                }
                else if (name.Equals("kontoblattbuchungen.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                        path_Kontoblattbuchungen = fileinfo.FullName;
                }
                else if (name.Equals("monatsverkehrszahlen personenkonten.csv"))
                {
                    // The personal-account balance list depends only on Chk_Saldenlisten, both for
                    // the yearly balances and for the mode 1 postings.
                    if (faktoren.Chk_Saldenlisten)
                        path_SaldenlistePersonen = fileinfo.FullName;
                }
                else if (name.Equals("op-listen debitoren.csv"))
                {
                    // Both open-item lists depend only on Chk_OpListen, not on what
                    // chk_OpListen_Checked reports.
                    if (faktoren.Chk_OpListen)
                        path_OpListeDebitoren = fileinfo.FullName;
                }
                else if (name.Equals("op-listen kreditoren.csv"))
                {
                    if (faktoren.Chk_OpListen)
                        path_OpListeKreditoren = fileinfo.FullName;
                }
            }
            // Master data is read first so the account lists are filled before any postings or
            // balances refer to them.
            if (!string.IsNullOrEmpty(path_SachkontenSaldenliste))
                Sachkonten(path_SachkontenSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // Debtors are read after general-ledger accounts. Each reader sorts its own list when
            // it finishes.
            if (!string.IsNullOrEmpty(path_Debitoren))
                Debitoren(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // Creditors follow debtors. Debtors and creditors are checked against separate ranges
            // from faktoren.
            if (!string.IsNullOrEmpty(path_Kreditoren))
                Kreditoren(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Aufbereitung_Buchungssatz chooses where postings come from. With 0 the individual
            // postings are read from the three posting files. With 1 the postings are built from
            // the monthly balance lists instead. Any other value produces no postings at all.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // The account statement is read first, then debtor postings, then creditor
                // postings. All three append to the same ListeBuchung in that order.
                if (!string.IsNullOrEmpty(path_Kontoblattbuchungen))
                    Buchungen(path_Kontoblattbuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (!string.IsNullOrEmpty(path_DebitorenBuchungen))
                    Buchungen(path_DebitorenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (!string.IsNullOrEmpty(path_KreditorenBuchungen))
                    Buchungen(path_KreditorenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // In mode 1, general-ledger balance postings are created before personal-account
                // ones.
                if (!string.IsNullOrEmpty(path_SaldenlisteSachkonten))
                    Buchungen_SaldenlisteSachkonten(path_SaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (!string.IsNullOrEmpty(path_SaldenlistePersonen))
                    Buchungen_SaldenlistePersonenkonten(path_SaldenlistePersonen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // The balance list of general-ledger accounts is read in every mode, independent of
            // the posting source chosen above. If it is missing, the user is told, but the import
            // continues.
            if (!string.IsNullOrEmpty(path_SaldenlisteSachkonten))
                SaldenlisteSachkonten(path_SaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            // Personal-account balances are read only when that file was found with
            // Chk_Saldenlisten set. No message is shown when it is missing.
            if (!string.IsNullOrEmpty(path_SaldenlistePersonen))
                SaldenlistePersonenkonten(path_SaldenlistePersonen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Open items are read last, and they do not depend on the posting mode.
            if (!string.IsNullOrEmpty(path_OpListeDebitoren))
                OffenePostenDebitoren(path_OpListeDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(path_OpListeKreditoren))
                OffenePostenKreditoren(path_OpListeKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Reads the debtor master file. Column 0 holds the account number and column 1 the name.
        /// Row 0 is a header.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData returns each line already split on ";", so line[0] and line[1] are
            // columns. Quotes are removed from each field separately below.
            var stringsDebDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            // Zeile counts data rows from 1 and is passed to ErrorResult together with the
            // exception.
            int Zeile = 0;
            foreach (var line in stringsDebDatei.Skip(1))
            {
                Zeile++;
                // A new record per row, so nothing from one row carries over into the next.
                Personenkonto stammdaten_Debitoren = new Personenkonto();
                try
                {
                    // Master records carry the start of the financial year as their date, and the
                    // new client number.
                    stammdaten_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammdaten_Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Quotes are removed first, so "\"0010005\"" can be parsed as a number below.
                    stammdaten_Debitoren.AltKonto = line[0].Replace("\"", "");
                    double alt_Konto;
                    // Normalises the number through double, which drops leading zeros: "0010005"
                    // becomes "10005". Text that does not parse stays unchanged.
                    if (double.TryParse(stammdaten_Debitoren.AltKonto, out alt_Konto))
                    {
                        stammdaten_Debitoren.AltKonto = alt_Konto.ToString();
                    }
                    // Conversion goes through kontenrahmen_Alt with KrWechselAktiv passed along.
                    // The result is tested for being numeric just below.
                    stammdaten_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammdaten_Debitoren.AltKonto, faktoren.KrWechselAktiv);
                    double konto;
                    // If the account frame cannot map the account to a number, the row is either
                    // recorded as rejected or, when a frame change is active, dropped without any
                    // notice.
                    if (!double.TryParse(stammdaten_Debitoren.KONTO, out konto))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            // Abgelehnt marks the record before it goes to the notice list. That
                            // list is reached through the type, not through the parameter, so it
                            // is shared across imports.
                            stammdaten_Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdaten_Debitoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                            continue;
                    }
                    // Example: a multiplier of 10 turns account 10005 into 100050. The range check
                    // below is made against the scaled number.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        stammdaten_Debitoren.KONTO = (Convert.ToInt64(stammdaten_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                    }
                    // Both limits are inclusive. With a range of 10000 to 69999, 10000 and 69999
                    // pass and 70000 does not. A converted number with a dot, such as "10005.3",
                    // passes the numeric check above but throws here, which leads to the row
                    // dialog.
                    if (Convert.ToInt64(stammdaten_Debitoren.KONTO) <
                        faktoren.Neu_Skr_Von_Debitoren ||
                        Convert.ToInt64(stammdaten_Debitoren.KONTO) >
                        faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // An account outside the debtor range asks the user. OK records the
                        // account as a notice and moves on to the next row; any other answer ends
                        // the whole debtor import, and the rows read so far are kept but not
                        // sorted.
                        if (stammdaten_Debitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdaten_Debitoren);
                            continue;
                        }
                        return;
                    }
                    // KURZBEZ and BEZEICHNUNG get the same name from column 1, with quotes
                    // removed.
                    stammdaten_Debitoren.KURZBEZ = line[1].Replace("\"", "");
                    stammdaten_Debitoren.BEZEICHNUNG = line[1].Replace("\"", "");
                    // "D" marks the record as a debtor. Buchungen uses the same letters for its
                    // account type.
                    stammdaten_Debitoren.TypKonto = "D";

                    // Only rows that passed the conversion and range checks reach the debtor
                    // master list.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stammdaten_Debitoren);
                }
                catch (Exception exc)
                {
                    // A row that throws also asks the user. OK skips only this row; any other
                    // answer stops the method, so the sort below does not run.
                    if (stammdaten_Debitoren.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data once the loop has finished. The early returns above do not
            // reach this point.
            stringsDebDatei.Clear();

            // Sorts numerically, so "9000" comes before "10000". A KONTO that is not numeric would
            // throw at this point.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Same flow as Debitoren, but for the creditor master file, with the creditor range and
        /// TypKonto "K".
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The creditor file has the same first two columns as the debtor file: number, then
            // name.
            var stringsKredDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsKredDatei.Skip(1))
            {
                Zeile++;
                Personenkonto stammdaten_Kreditoren = new Personenkonto();
                try
                {
                    stammdaten_Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammdaten_Kreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Quotes are removed before the number is normalised, so "\"0070001\"" ends as
                    // "70001".
                    stammdaten_Kreditoren.AltKonto = line[0].Replace("\"", "");

                    double alt_Konto;
                    if (double.TryParse(stammdaten_Kreditoren.AltKonto, out alt_Konto))
                    {
                        stammdaten_Kreditoren.AltKonto = alt_Konto.ToString();
                    }

                    // Uses the same personal-account converter as for debtors. Creditors and
                    // debtors are told apart only by the range test below.
                    stammdaten_Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammdaten_Kreditoren.AltKonto, faktoren.KrWechselAktiv);
                    double konto;
                    if (!double.TryParse(stammdaten_Kreditoren.KONTO, out konto))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            // Rejected creditors go to the same shared notice list as rejected
                            // debtors.
                            stammdaten_Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdaten_Kreditoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                            continue;
                    }
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        // Example: multiplier 10 and account 70001 give 700010, which must then
                        // lie inside the creditor range.
                        stammdaten_Kreditoren.KONTO = (Convert.ToInt64(stammdaten_Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                    }
                    // Out-of-range handling is the same as for debtors: OK records a notice and
                    // continues, any other answer aborts the creditor import.
                    if (Convert.ToInt64(stammdaten_Kreditoren.KONTO) <
                        faktoren.Neu_Skr_Von_Kreditoren ||
                        Convert.ToInt64(stammdaten_Kreditoren.KONTO) >
                        faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (stammdaten_Kreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdaten_Kreditoren);
                            continue;
                        }
                        return;
                    }
                    stammdaten_Kreditoren.KURZBEZ = line[1].Replace("\"", "");
                    stammdaten_Kreditoren.BEZEICHNUNG = line[1].Replace("\"", "");
                    // "K" marks creditor records.
                    stammdaten_Kreditoren.TypKonto = "K";

                    // Only rows that passed the conversion and range checks reach the creditor
                    // master list.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stammdaten_Kreditoren);
                }
                catch (Exception exc)
                {
                    if (stammdaten_Kreditoren.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            stringsKredDatei.Clear();

            // Numeric sort, so 9000 comes before 70001. A KONTO with a dot would throw here,
            // outside the row handling.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Builds the general-ledger master records from the monthly balance list of general-ledger
        /// accounts. Column 0 holds the number and column 1 the label.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The general-ledger balance list is also the source of general-ledger master data.
            // This reader uses only its first two columns.
            var stringsSachkontenDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsSachkontenDatei.Skip(1))
            {
                Zeile++;
                Sachkonto stammdaten_Sachkonten = new Sachkonto();
                Unterkonto stammdaten_Unterkonten = new Unterkonto();
                try
                {
                    stammdaten_Sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammdaten_Sachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Quotes are removed from column 0 before the number is normalised through
                    // double.
                    stammdaten_Sachkonten.AltKonto = line[0].Replace("\"", "");

                    double alt_Konto;
                    if (double.TryParse(stammdaten_Sachkonten.AltKonto, out alt_Konto))
                    {
                        stammdaten_Sachkonten.AltKonto = alt_Konto.ToString();
                    }

                    // Konverter_Konto_Sachkonten can return a dotted "main.sub" number, which is
                    // split further down.
                    stammdaten_Sachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammdaten_Sachkonten.AltKonto, faktoren.KrWechselAktiv);
                    double konto;
                    // "1200.3" parses as a double, so dotted results pass this check and reach the
                    // split below.
                    if (!double.TryParse(stammdaten_Sachkonten.KONTO, out konto))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammdaten_Sachkonten.Abgelehnt = true;
                            // Rejected accounts go to the shared general-ledger notice list,
                            // reached through the type.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammdaten_Sachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                            continue;
                    }
                    // KURZBEZ and BEZEICHNUNG both start with the label from column 1. The dotted
                    // case below may move it to the sub-account.
                    stammdaten_Sachkonten.KURZBEZ = line[1].Replace("\"", "");
                    stammdaten_Sachkonten.BEZEICHNUNG = line[1].Replace("\"", "");

                    // When the converted number contains a dot, the part before the dot is the
                    // main account and the part after it is a sub-account. For example, "1200.3"
                    // gives main account 1200 with sub-account 3. The label then goes to the
                    // sub-account, and the main account's texts are cleared.
                    string[] konvertiertesKonto = stammdaten_Sachkonten.KONTO.Split('.');
                    if (konvertiertesKonto.Length > 1)
                    {
                        stammdaten_Sachkonten.KONTO = konvertiertesKonto[0];

                        // Gets the client number as Int64, the year start, the sub part, the label
                        // and the main part. A non-numeric client number throws and leads to the
                        // row dialog.
                        stammdaten_Unterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, konvertiertesKonto[1], stammdaten_Sachkonten.BEZEICHNUNG, konvertiertesKonto[0]);
                        stammdaten_Sachkonten.KURZBEZ = string.Empty;
                        stammdaten_Sachkonten.BEZEICHNUNG = string.Empty;
                    }
                    double konto_;
                    // A numeric main account is passed with faktoren to
                    // Sachkonto_Nummern_Erweitern. A non-numeric one is added as it stands.
                    if (double.TryParse(stammdaten_Sachkonten.KONTO, out konto_))
                    {
                        stammdaten_Sachkonten.Sachkonto_Nummern_Erweitern(stammdaten_Sachkonten, faktoren);
                    }

                    stammdaten_Sachkonten.TypKonto = "S";
                    // The main account is added even when its label has moved to the sub-account.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammdaten_Sachkonten);

                    // Only sub-accounts that were actually derived carry SATZARTUKTO "UK". The
                    // empty placeholder object is never added.
                    if (stammdaten_Unterkonten.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammdaten_Unterkonten);
                }
                catch (Exception exc)
                {
                    if (stammdaten_Sachkonten.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data after the last row. A return from the row dialog skips this
            // and both sorts below.
            stringsSachkontenDatei.Clear();

            // Both lists are sorted numerically. A non-numeric KONTO would throw here, outside the
            // row handling.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Reads one posting file: the account statement, debtor postings or creditor postings. All
        /// three share this column layout, with dates in columns 12 and 13, cost centres in 4 and
        /// 8, debit and credit in 16 and 17, document numbers in 20 and 21, text in 22 and the
        /// counter-account in 23.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The account statement, debtor postings and creditor postings all come through here,
            // one file per call. Rows are appended in file order.
            var stringsKontoblattDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsKontoblattDatei.Skip(1))
            {
                Zeile++;
                // A new Buchung and Unterkonto per row. The Unterkonto is handed to
                // Ermitteln_Konto.
                Buchung Buchungssaetze = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    // MANDANT is set first, so a posting rejected below already carries the client
                    // number in the notice list.
                    Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The inner try drops a row without notice when its account column is not a
                    // number, for example a sum or blank line.
                    try
                    {
                        // Leading zeros are already dropped here: "\"001200\"" becomes "1200".
                        // "1200.5" or text throws, and the inner catch drops the row.
                        Buchungssaetze.AltKonto = Convert.ToInt64(line[0].Replace("\"", "")).ToString();
                        double alt_konto;
                        if (double.TryParse(Buchungssaetze.AltKonto, out alt_konto))
                        {
                            Buchungssaetze.AltKonto = alt_konto.ToString();
                        }

                        bool skipKonto_Kontoblattbuchungen = false;
                        double alt_Konto;
                        if (double.TryParse(Buchungssaetze.AltKonto, out alt_Konto))
                        {
                            // The skip list is checked with the normalised old account number.
                            skipKonto_Kontoblattbuchungen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssaetze.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto_Kontoblattbuchungen = kontenrahmen_Alt.SkipKonto_Check(Buchungssaetze.AltKonto);
                        }
                        // Accounts on the frame's skip list produce no posting.
                        if (skipKonto_Kontoblattbuchungen) continue;

                        // The record's own Ermitteln_Konto produces the new account. The Abgelehnt
                        // flag is read right after the call.
                        Buchungssaetze.KONTO = Buchungssaetze.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (Buchungssaetze.Abgelehnt)
                        {
                            // Rejected postings are recorded in the shared notice list and are not
                            // imported.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssaetze);
                            continue;
                        }
                    }
                    catch (Exception)
                    {
                        // Any exception in this part, including one thrown inside Ermitteln_Konto,
                        // drops the row without a dialog.
                        continue;
                    }

                    // DateTime.Parse and Convert.ToDateTime use the current culture. A date that
                    // fails to parse goes to the outer catch and asks the user.
                    Buchungssaetze.BUCHUNGSDATUMTAG = line[12].Replace("\"", "");
                    // ErmittelnWirtschaftJahresMonat derives the financial-year month from
                    // Wj_Beginn and the posting date.
                    Buchungssaetze.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungssaetze.BUCHUNGSDATUMTAG);
                    // Calendar month and year are stored as text without leading zeros, so March
                    // gives "3".
                    Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchungssaetze.BELEGDATUM = line[13].Replace("\"", "");
                    // The document date is checked against the posting date with the rules in
                    // faktoren. A document date that does not parse throws before the check runs.
                    Buchungssaetze.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungssaetze.BELEGDATUM), faktoren);

                    Buchungssaetze.BELEGNR = line[20].Replace("\"", "");
                    Buchungssaetze.BELEGNR2 = line[21].Replace("\"", "");
                    // Free fields 2 and 3 take columns 18 and 19 as text. Free field 1 is filled
                    // from the counter-account further down.
                    Buchungssaetze.BU_FREIESFELD2 = line[18].Replace("\"", "");
                    Buchungssaetze.BU_FREIESFELD3 = line[19].Replace("\"", "");

                    // KOST1 and GKOST1 start with the same value from column 4 and are only
                    // changed together.
                    Buchungssaetze.KOST1 = line[4].Replace("\"", "");
                    Buchungssaetze.GKOST1 = line[4].Replace("\"", "");
                    // Cost centre "0" in the export means no cost centre, so both fields are
                    // cleared before the mapping lookup.
                    if (Buchungssaetze.KOST1 == "0")
                    {
                        Buchungssaetze.KOST1 = "";
                        Buchungssaetze.GKOST1 = "";
                    }

                    // After the clearing above, an empty KOST1 is also looked up, so a Dict_Kost1
                    // entry for "" would apply to rows without a cost centre.
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchungssaetze.KOST1))
                    {
                        Buchungssaetze.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchungssaetze.KOST1];
                        Buchungssaetze.GKOST1 = Buchungssaetze.KOST1;
                    }

                    // Column 8 holds cost centre 2, which is handled exactly like cost centre 1.
                    Buchungssaetze.KOST2 = line[8].Replace("\"", "");
                    Buchungssaetze.GKOST2 = line[8].Replace("\"", "");
                    if (Buchungssaetze.KOST2 == "0")
                    {
                        Buchungssaetze.KOST2 = "";
                        Buchungssaetze.GKOST2 = "";
                    }

                    // A key found in Dict_Kost2 replaces both fields with its value. Other values
                    // are kept unchanged.
                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(Buchungssaetze.KOST2))
                    {
                        Buchungssaetze.KOST2 = kontenrahmen_Alt.Dict_Kost2[Buchungssaetze.KOST2];
                        Buchungssaetze.GKOST2 = Buchungssaetze.KOST2;
                    }

                    // Semicolons in the text are replaced so the text cannot split a later
                    // semicolon-separated field.
                    Buchungssaetze.BUCHUNGSTEXT = line[22].Replace("\"", "").Replace(";", "-");

                    if (!string.IsNullOrEmpty(line[16].Replace("\"", "")))
                    {
                        Buchungssaetze.BetragSoll = Convert.ToDouble(line[16].Replace("\"", ""));
                    }
                    if (!string.IsNullOrEmpty(line[17].Replace("\"", "")))
                    {
                        // Credit is stored as a negative amount. Example: debit 100.00 and credit
                        // 40.00 on one row give BETRAG 60.00.
                        Buchungssaetze.BetragHaben = Convert.ToDouble(line[17].Replace("\"", "")) * -1;
                    }
                    Buchungssaetze.BETRAG = Buchungssaetze.BetragSoll + Buchungssaetze.BetragHaben;

                    // Rows whose debit and credit cancel to zero are not imported.
                    if (Buchungssaetze.BETRAG == 0)
                        continue;

                    // The counter-account is later passed as an Int64, so a non-numeric entry
                    // throws there and leads to the row dialog.
                    if (!string.IsNullOrEmpty(line[23].Replace("\"", "")))
                    {
                        Buchungssaetze.AltGegenkonto = line[23].Replace("\"", "");
                    }
                    else
                    {
                        // A posting without a counter-account is booked against the clearing
                        // account.
                        Buchungssaetze.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    // BU_FREIESFELD1 receives the same text as AltGegenkonto, either from the
                    // export or the clearing account.
                    Buchungssaetze.BU_FREIESFELD1 = Buchungssaetze.AltGegenkonto;

                    // The account type comes from the scaled old account number and the debtor and
                    // creditor ranges. Anything outside both ranges counts as a general-ledger
                    // account. "&" evaluates both sides, which changes only evaluation, not the
                    // result.
                    if ((Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren &
                            (Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // Example: multiplier 10, debtor range 100000 to 699999 and old account
                        // 10005 give 100050, so TypKonto is "D".
                        Buchungssaetze.TypKonto = "D";
                    }
                    else if ((Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Kreditoren &
                            (Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        // Example: with the creditor range 700000 to 999999, old account 70001
                        // times 10 gives 700010, so TypKonto is "K".
                        Buchungssaetze.TypKonto = "K";
                    }
                    else Buchungssaetze.TypKonto = "S";

                    // The key test below compares GEGENKONTO, so this call, which receives the
                    // counter-account, amount and faktoren, has to come first.
                    Buchungssaetze.KontenblattGegenkonto(Convert.ToInt64(Buchungssaetze.AltGegenkonto), Buchungssaetze.BETRAG, faktoren);

                    // A posting that touches any of the three opening-balance accounts, on either
                    // side, is marked with key "7" and its amount is also kept as
                    // BetragSaldovortrag. All other postings get key "4".
                    if (Convert.ToInt64(Buchungssaetze.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Buchungssaetze.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // Example: if Neu_Skr_Sv_Sach is 9000 and the counter-account is 9000, the
                        // posting gets key "7" and BetragSaldovortrag equals BETRAG.
                        Buchungssaetze.BUCHUNGSSL = "7";
                        Buchungssaetze.BetragSaldovortrag = Buchungssaetze.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchungssaetze.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Buchungssaetze.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        // The debtor opening-balance account is tested second. A posting that
                        // matches an earlier test stays with that branch.
                        Buchungssaetze.BUCHUNGSSL = "7";
                        Buchungssaetze.BetragSaldovortrag = Buchungssaetze.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchungssaetze.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Buchungssaetze.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Buchungssaetze.BUCHUNGSSL = "7";
                        Buchungssaetze.BetragSaldovortrag = Buchungssaetze.BETRAG;
                    }
                    else
                    {
                        // Postings that touch none of the three opening-balance accounts get key
                        // "4" and no BetragSaldovortrag.
                        Buchungssaetze.BUCHUNGSSL = "4";
                    }

                    // Only postings with a resolved account, parsable dates and a non-zero amount
                    // reach ListeBuchung.
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                }
                catch (Exception exc)
                {
                    if (Buchungssaetze.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data. Returning from the row dialog leaves this line out.
            stringsKontoblattDatei.Clear();
        }

        /// <summary>
        /// Turns the monthly balance list of personal accounts into postings: one opening posting
        /// from EbSaldo, plus one posting per non-zero monthly debit or credit against the clearing
        /// account.
        /// </summary>
        private void Buchungen_SaldenlistePersonenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The balance list has three columns per month. This method reads the debit and credit
            // of each month and leaves the third column unread.
            var stringsSaldenlisteDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsSaldenlisteDatei.Skip(1))
            {
                Zeile++;
                // Saldo holds the amounts parsed from this row. Buchungssaetze first resolves the
                // account, and is then replaced by a new Buchung for each posting.
                Saldo Saldenliste = new Saldo();
                Buchung Buchungssaetze = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                // buchungskreis stays 0 and is copied into every posting of this row.
                int buchungskreis = 0;
                // These three values carry the resolved account from the lookup record into every
                // posting built below.
                string alt_konto = string.Empty;
                string konto = string.Empty;
                string ukonto_konto = string.Empty;
                // A row with fewer than 50 columns ends the whole method at the first such row.
                // Rows after it are not read, but postings already created are kept.
                if (line.Length < 50)
                {
                    MessageBox.Show("Die Saldenliste Personenkonten beinhaltet nicht alle Monate eines Jahres." +
                    "\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlistePersonenkonten", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                try
                {
                    #region EBsaldo

                    // Column 0 is the account number. Quotes are removed and leading zeros
                    // dropped, as in the other readers.
                    Buchungssaetze.AltKonto = line[0].Replace("\"", string.Empty);
                    double alt_Konto;
                    if (double.TryParse(Buchungssaetze.AltKonto, out alt_Konto))
                    {
                        Buchungssaetze.AltKonto = alt_Konto.ToString();
                    }
                    bool skipKonto_Monatsvortrage = false;
                    double alt_Konto_;
                    if (double.TryParse(Buchungssaetze.AltKonto, out alt_Konto_))
                    {
                        // A numeric old account is checked against the skip list in integer form,
                        // and text as it stands.
                        skipKonto_Monatsvortrage = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssaetze.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto_Monatsvortrage = kontenrahmen_Alt.SkipKonto_Check(Buchungssaetze.AltKonto);
                    }
                    if (skipKonto_Monatsvortrage) continue;

                    // UKONTO_KONTO is read from the lookup record right after this call and copied
                    // into every posting.
                    Buchungssaetze.KONTO = Buchungssaetze.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (Buchungssaetze.Abgelehnt)
                    {
                        // Rejected accounts go to the notice list, and no posting is created for
                        // the row.
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssaetze);
                        continue;
                    }
                    // Copies the resolved values, because Buchungssaetze is replaced for each
                    // posting.
                    alt_konto = Buchungssaetze.AltKonto;
                    konto = Buchungssaetze.KONTO;
                    ukonto_konto = Buchungssaetze.UKONTO_KONTO;
                    // Rows whose converted account is itself an opening-balance account are
                    // skipped, so no opening posting is made against its own account.
                    if (Buchungssaetze.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                    Buchungssaetze.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                    Buchungssaetze.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) continue;

                    // Of the three opening columns, only EbSaldo becomes a posting below.
                    if (!string.IsNullOrEmpty(line[2])) { Saldenliste.EbSoll = Convert.ToDouble(line[2]); }
                    if (!string.IsNullOrEmpty(line[3])) { Saldenliste.EbHaben = Convert.ToDouble(line[3]); }
                    if (!string.IsNullOrEmpty(line[4])) { Saldenliste.EbSaldo = Convert.ToDouble(line[4]); }

                    // Month 1 takes debit from column 5 and credit from column 6. Month m uses
                    // columns 3m+2 and 3m+3, so month 12 ends at columns 38 and 39.
                    if (!string.IsNullOrEmpty(line[5])) { Saldenliste.Soll01 = Convert.ToDouble(line[5]); }
                    if (!string.IsNullOrEmpty(line[6])) { Saldenliste.Haben01 = Convert.ToDouble(line[6]); }

                    // Column 7, between month 1 and month 2, is not read. The same holds for every
                    // third column after it.
                    if (!string.IsNullOrEmpty(line[8])) { Saldenliste.Soll02 = Convert.ToDouble(line[8]); }
                    if (!string.IsNullOrEmpty(line[9])) { Saldenliste.Haben02 = Convert.ToDouble(line[9]); }

                    if (!string.IsNullOrEmpty(line[11])) { Saldenliste.Soll03 = Convert.ToDouble(line[11]); }
                    if (!string.IsNullOrEmpty(line[12])) { Saldenliste.Haben03 = Convert.ToDouble(line[12]); }

                    if (!string.IsNullOrEmpty(line[14])) { Saldenliste.Soll04 = Convert.ToDouble(line[14]); }
                    if (!string.IsNullOrEmpty(line[15])) { Saldenliste.Haben04 = Convert.ToDouble(line[15]); }

                    if (!string.IsNullOrEmpty(line[17])) { Saldenliste.Soll05 = Convert.ToDouble(line[17]); }
                    if (!string.IsNullOrEmpty(line[18])) { Saldenliste.Haben05 = Convert.ToDouble(line[18]); }

                    if (!string.IsNullOrEmpty(line[20])) { Saldenliste.Soll06 = Convert.ToDouble(line[20]); }
                    if (!string.IsNullOrEmpty(line[21])) { Saldenliste.Haben06 = Convert.ToDouble(line[21]); }

                    if (!string.IsNullOrEmpty(line[23])) { Saldenliste.Soll07 = Convert.ToDouble(line[23]); }
                    if (!string.IsNullOrEmpty(line[24])) { Saldenliste.Haben07 = Convert.ToDouble(line[24]); }


                    if (!string.IsNullOrEmpty(line[26])) { Saldenliste.Soll08 = Convert.ToDouble(line[26]); }
                    if (!string.IsNullOrEmpty(line[27])) { Saldenliste.Haben08 = Convert.ToDouble(line[27]); }

                    if (!string.IsNullOrEmpty(line[29])) { Saldenliste.Soll09 = Convert.ToDouble(line[29]); }
                    if (!string.IsNullOrEmpty(line[30])) { Saldenliste.Haben09 = Convert.ToDouble(line[30]); }

                    if (!string.IsNullOrEmpty(line[32])) { Saldenliste.Soll10 = Convert.ToDouble(line[32]); }
                    if (!string.IsNullOrEmpty(line[33])) { Saldenliste.Haben10 = Convert.ToDouble(line[33]); }

                    if (!string.IsNullOrEmpty(line[35])) { Saldenliste.Soll11 = Convert.ToDouble(line[35]); }
                    if (!string.IsNullOrEmpty(line[36])) { Saldenliste.Haben11 = Convert.ToDouble(line[36]); }

                    // The last values read are in columns 38 and 39, so the 50-column check above
                    // covers more columns than are used.
                    if (!string.IsNullOrEmpty(line[38])) { Saldenliste.Soll12 = Convert.ToDouble(line[38]); }
                    if (!string.IsNullOrEmpty(line[39])) { Saldenliste.Haben12 = Convert.ToDouble(line[39]); }
                    #endregion
                    #region Monatsvortrag
                    //EbSaldo
                    if (!string.IsNullOrEmpty(konto))
                    {
                        // The opening balance is booked in financial-year month 1 with key "7",
                        // against the opening-balance account that matches the account type.
                        if (Saldenliste.EbSaldo != 0)
                        {
                            // A new Buchung per posting, so each entry in ListeBuchung is a
                            // separate object. Reusing one object would make all entries show the
                            // last values set.
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "7";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;

                            // The type is taken from the old account number. If it is at or below
                            // the general-ledger upper limit after scaling, it is a general-ledger
                            // account; if it lies in the debtor range, it is a debtor; anything
                            // else is treated as a creditor.
                            if ((Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                // Example: multiplier 1, general-ledger upper limit 9999 and old
                                // account 1200 give 1200 <= 9999, so the counter-account is
                                // Neu_Skr_Sv_Sach.
                                Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren &&
                                (Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Example: multiplier 10, debtor range 100000 to 699999 and old
                                // account 10005 give 100050, so the counter-account is
                                // Neu_Skr_Sv_Deb.
                                Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                                Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                            // The opening amount keeps its sign, so a negative EbSaldo books a
                            // negative amount.
                            Buchungssaetze.BETRAG = Saldenliste.EbSaldo;

                            Buchungssaetze.WjMonat = 1;
                            // BuchungsMonat(1) gives the date for the first financial-year month.
                            // It is formatted with the current culture's short date and parsed
                            // back with the same culture.
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            // The document date equals the posting date for postings built from
                            // the balance list.
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            // The document number is the account plus the financial-year month.
                            // For example, account 10005 in month 3 gives "10005_3".
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            // The opening posting and the monthly postings use different texts, so
                            // they can be told apart in ListeBuchung.
                            Buchungssaetze.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Each non-zero monthly debit becomes a separate posting dated by
                        // BuchungsMonat for that month. Credits follow with their sign flipped, so
                        // debit 100 and credit 40 in month 1 give two postings, +100 and -40.
                        if (Saldenliste.Soll01 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            // Monthly postings use key "4" and the clearing account as
                            // counter-account.
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Debit amounts are booked as they stand. Example: Soll01 100.00 gives
                            // BETRAG 100.00.
                            Buchungssaetze.BETRAG = Saldenliste.Soll01;

                            Buchungssaetze.WjMonat = 1;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 1 credit from column 6 becomes a posting of its own, separate from
                        // the month 1 debit.
                        if (Saldenliste.Haben01 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Example: Haben01 40.00 gives BETRAG -40.00.
                            Buchungssaetze.BETRAG = Saldenliste.Haben01 * -1;

                            Buchungssaetze.WjMonat = 1;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 2 debit from column 8, booked with WjMonat 2 and a document number
                        // ending in "_2". A zero value creates nothing.
                        if (Saldenliste.Soll02 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll02;

                            Buchungssaetze.WjMonat = 2;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 2 credit from column 9, with its sign reversed: 25.50 becomes
                        // -25.50.
                        if (Saldenliste.Haben02 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben02 * -1;

                            Buchungssaetze.WjMonat = 2;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 3 debit from column 11. BuchungsMonat(3) supplies its date.
                        if (Saldenliste.Soll03 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll03;

                            Buchungssaetze.WjMonat = 3;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 3 credit from column 12, booked as a negative amount in WjMonat 3.
                        if (Saldenliste.Haben03 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben03 * -1;

                            Buchungssaetze.WjMonat = 3;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 4 debit from column 14, for example "10005_4" as document number
                        // for account 10005.
                        if (Saldenliste.Soll04 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll04;

                            Buchungssaetze.WjMonat = 4;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 4 credit from column 15. A credit of 0 is skipped like a debit of
                        // 0.
                        if (Saldenliste.Haben04 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben04 * -1;

                            Buchungssaetze.WjMonat = 4;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 5 debit from column 17.
                        if (Saldenliste.Soll05 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll05;

                            Buchungssaetze.WjMonat = 5;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 5 credit from column 18, with its sign reversed.
                        if (Saldenliste.Haben05 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben05 * -1;

                            Buchungssaetze.WjMonat = 5;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 6 debit from column 20. The calendar month stored depends on where
                        // BuchungsMonat places financial-year month 6.
                        if (Saldenliste.Soll06 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll06;

                            Buchungssaetze.WjMonat = 6;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 6 credit from column 21.
                        if (Saldenliste.Haben06 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben06 * -1;

                            Buchungssaetze.WjMonat = 6;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 7 debit from column 23, the first value after the seventh unread
                        // column.
                        if (Saldenliste.Soll07 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll07;

                            Buchungssaetze.WjMonat = 7;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 7 credit from column 24, booked as a negative amount.
                        if (Saldenliste.Haben07 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben07 * -1;

                            Buchungssaetze.WjMonat = 7;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 8 debit from column 26.
                        if (Saldenliste.Soll08 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll08;

                            Buchungssaetze.WjMonat = 8;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 8 credit from column 27. Example: 12.30 becomes -12.30.
                        if (Saldenliste.Haben08 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben08 * -1;

                            Buchungssaetze.WjMonat = 8;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 9 debit from column 29, with document number ending in "_9".
                        if (Saldenliste.Soll09 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll09;

                            Buchungssaetze.WjMonat = 9;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 9 credit from column 30.
                        if (Saldenliste.Haben09 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben09 * -1;

                            Buchungssaetze.WjMonat = 9;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 10 debit from column 32. The document number ends in "_10".
                        if (Saldenliste.Soll10 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll10;

                            Buchungssaetze.WjMonat = 10;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 10 credit from column 33, with its sign reversed.
                        if (Saldenliste.Haben10 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben10 * -1;

                            Buchungssaetze.WjMonat = 10;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 11 debit from column 35.
                        if (Saldenliste.Soll11 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll11;

                            Buchungssaetze.WjMonat = 11;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 11 credit from column 36.
                        if (Saldenliste.Haben11 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben11 * -1;

                            Buchungssaetze.WjMonat = 11;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 12 debit from column 38, the last debit column read.
                        if (Saldenliste.Soll12 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll12;

                            Buchungssaetze.WjMonat = 12;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 12 credit from column 39, the last column read from the row.
                        if (Saldenliste.Haben12 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben12 * -1;

                            Buchungssaetze.WjMonat = 12;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                    }
                    #endregion
                }
                catch (Exception exc)
                {
                    // On an error, the user chooses between skipping the row and stopping.
                    // Stopping keeps every posting created so far.
                    if (Buchungssaetze.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data. The early returns above leave the list as it is.
            stringsSaldenlisteDatei.Clear();
        }

        /// <summary>
        /// General-ledger counterpart of Buchungen_SaldenlistePersonenkonten. It uses the same
        /// column layout, the same 50-column limit and the same posting rules, but resolves the
        /// account through Ermitteln_Konto_Eindeutig_Sachkonten.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the same general-ledger balance list that Sachkonten and SaldenlisteSachkonten
            // use, with the same column layout.
            var stringsSaldenlisteDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsSaldenlisteDatei.Skip(1))
            {
                Zeile++;
                // Holds the amounts of one row. Buchungssaetze resolves the account first and is
                // replaced for each posting.
                Saldo Saldenliste = new Saldo();
                Buchung Buchungssaetze = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                // The booking circle stays 0 for every posting built from this row.
                int buchungskreis = 0;
                string alt_konto = string.Empty;
                string konto = string.Empty;
                string ukonto_konto = string.Empty;

                // A row with fewer than 50 columns shows a message and ends the method. Postings
                // already added stay in ListeBuchung.
                if (line.Length < 50)
                {
                    MessageBox.Show("Die Saldenliste beinhaltet nicht alle Monate eines Jahres." +
                        "\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlisteSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                try
                {
                    #region EBsaldo
                    // Quotes are removed from column 0, and a numeric value loses its leading
                    // zeros through double.
                    Buchungssaetze.AltKonto = line[0].Replace("\"", string.Empty);
                    double alt_Konto;
                    if (double.TryParse(Buchungssaetze.AltKonto, out alt_Konto))
                    {
                        Buchungssaetze.AltKonto = alt_Konto.ToString();
                    }
                    bool skipKonto_Monatsvortrage = false;
                    double alt_Konto_;
                    if (double.TryParse(Buchungssaetze.AltKonto, out alt_Konto_))
                    {
                        // A numeric account is passed to the skip list as an integer string, and
                        // text is passed unchanged.
                        skipKonto_Monatsvortrage = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssaetze.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto_Monatsvortrage = kontenrahmen_Alt.SkipKonto_Check(Buchungssaetze.AltKonto);
                    }
                    if (skipKonto_Monatsvortrage) continue;

                    // The general-ledger variant of the account lookup. Abgelehnt and UKONTO_KONTO
                    // are read from the lookup record afterwards.
                    Buchungssaetze.KONTO = Buchungssaetze.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (Buchungssaetze.Abgelehnt)
                    {
                        // A rejected account is recorded once in the notice list, and none of its
                        // amounts are booked.
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssaetze);
                        continue;
                    }
                    // The resolved values are kept, because Buchungssaetze is replaced by a new
                    // Buchung for each posting below.
                    alt_konto = Buchungssaetze.AltKonto;
                    konto = Buchungssaetze.KONTO;
                    ukonto_konto = Buchungssaetze.UKONTO_KONTO;
                    // Skips the opening-balance accounts so their balances are not booked against
                    // themselves.
                    if (Buchungssaetze.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                    Buchungssaetze.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                    Buchungssaetze.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) continue;

                    // Only EbSaldo from these three opening columns becomes a posting. Cells are
                    // converted with the current culture.
                    if (!string.IsNullOrEmpty(line[2])) { Saldenliste.EbSoll = Convert.ToDouble(line[2]); }
                    if (!string.IsNullOrEmpty(line[3])) { Saldenliste.EbHaben = Convert.ToDouble(line[3]); }
                    if (!string.IsNullOrEmpty(line[4])) { Saldenliste.EbSaldo = Convert.ToDouble(line[4]); }

                    // Month 1 sits in columns 5 and 6. Each later month moves three columns to the
                    // right.
                    if (!string.IsNullOrEmpty(line[5])) { Saldenliste.Soll01 = Convert.ToDouble(line[5]); }
                    if (!string.IsNullOrEmpty(line[6])) { Saldenliste.Haben01 = Convert.ToDouble(line[6]); }

                    if (!string.IsNullOrEmpty(line[8])) { Saldenliste.Soll02 = Convert.ToDouble(line[8]); }
                    if (!string.IsNullOrEmpty(line[9])) { Saldenliste.Haben02 = Convert.ToDouble(line[9]); }

                    if (!string.IsNullOrEmpty(line[11])) { Saldenliste.Soll03 = Convert.ToDouble(line[11]); }
                    if (!string.IsNullOrEmpty(line[12])) { Saldenliste.Haben03 = Convert.ToDouble(line[12]); }

                    if (!string.IsNullOrEmpty(line[14])) { Saldenliste.Soll04 = Convert.ToDouble(line[14]); }
                    if (!string.IsNullOrEmpty(line[15])) { Saldenliste.Haben04 = Convert.ToDouble(line[15]); }

                    if (!string.IsNullOrEmpty(line[17])) { Saldenliste.Soll05 = Convert.ToDouble(line[17]); }
                    if (!string.IsNullOrEmpty(line[18])) { Saldenliste.Haben05 = Convert.ToDouble(line[18]); }

                    if (!string.IsNullOrEmpty(line[20])) { Saldenliste.Soll06 = Convert.ToDouble(line[20]); }
                    if (!string.IsNullOrEmpty(line[21])) { Saldenliste.Haben06 = Convert.ToDouble(line[21]); }

                    if (!string.IsNullOrEmpty(line[23])) { Saldenliste.Soll07 = Convert.ToDouble(line[23]); }
                    if (!string.IsNullOrEmpty(line[24])) { Saldenliste.Haben07 = Convert.ToDouble(line[24]); }


                    if (!string.IsNullOrEmpty(line[26])) { Saldenliste.Soll08 = Convert.ToDouble(line[26]); }
                    if (!string.IsNullOrEmpty(line[27])) { Saldenliste.Haben08 = Convert.ToDouble(line[27]); }

                    if (!string.IsNullOrEmpty(line[29])) { Saldenliste.Soll09 = Convert.ToDouble(line[29]); }
                    if (!string.IsNullOrEmpty(line[30])) { Saldenliste.Haben09 = Convert.ToDouble(line[30]); }

                    if (!string.IsNullOrEmpty(line[32])) { Saldenliste.Soll10 = Convert.ToDouble(line[32]); }
                    if (!string.IsNullOrEmpty(line[33])) { Saldenliste.Haben10 = Convert.ToDouble(line[33]); }

                    if (!string.IsNullOrEmpty(line[35])) { Saldenliste.Soll11 = Convert.ToDouble(line[35]); }
                    if (!string.IsNullOrEmpty(line[36])) { Saldenliste.Haben11 = Convert.ToDouble(line[36]); }

                    if (!string.IsNullOrEmpty(line[38])) { Saldenliste.Soll12 = Convert.ToDouble(line[38]); }
                    // Month 12 in columns 38 and 39 is the last pair read. The 50-column check
                    // covers more than this.
                    if (!string.IsNullOrEmpty(line[39])) { Saldenliste.Haben12 = Convert.ToDouble(line[39]); }
                    #endregion
                    #region Monatsvortrag
                    //EbSaldo
                    if (!string.IsNullOrEmpty(konto))
                    {
                        // A zero opening balance produces no opening posting. The monthly postings
                        // below are still created.
                        if (Saldenliste.EbSaldo != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "7";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;

                            // Example: multiplier 1, upper limit 9999 and account 4400 give 4400
                            // <= 9999, so the opening posting goes against Neu_Skr_Sv_Sach.
                            if ((Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren &&
                                (Convert.ToInt64(Buchungssaetze.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Reached only when the scaled account exceeds the general-ledger
                                // limit and lies within the debtor range.
                                Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                                Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                            // The opening balance is booked with its sign, so a credit balance
                            // gives a negative amount.
                            Buchungssaetze.BETRAG = Saldenliste.EbSaldo;

                            Buchungssaetze.WjMonat = 1;
                            // Financial-year month 1 gives the date, which is then split into
                            // calendar month and year through the current culture.
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            // Example: account 4400 gives "4400_1", the same number as its month-1
                            // postings.
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }

                        // Month 1 debit from column 5 becomes a posting with key "4" against the
                        // clearing account.
                        if (Saldenliste.Soll01 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll01;

                            Buchungssaetze.WjMonat = 1;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 1 credit from column 6. Example: 40.00 becomes -40.00.
                        if (Saldenliste.Haben01 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben01 * -1;

                            Buchungssaetze.WjMonat = 1;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 2 debit from column 8.
                        if (Saldenliste.Soll02 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll02;

                            Buchungssaetze.WjMonat = 2;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 2 credit from column 9, with its sign reversed.
                        if (Saldenliste.Haben02 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben02 * -1;

                            Buchungssaetze.WjMonat = 2;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 3 debit from column 11, dated through BuchungsMonat(3).
                        if (Saldenliste.Soll03 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll03;

                            Buchungssaetze.WjMonat = 3;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 3 credit from column 12.
                        if (Saldenliste.Haben03 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben03 * -1;

                            Buchungssaetze.WjMonat = 3;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 4 debit from column 14, with a document number ending in "_4".
                        if (Saldenliste.Soll04 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssaetze.BETRAG = Saldenliste.Soll04;

                            Buchungssaetze.WjMonat = 4;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 4 credit from column 15.
                        if (Saldenliste.Haben04 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssaetze.BETRAG = Saldenliste.Haben04 * -1;

                            Buchungssaetze.WjMonat = 4;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 5 debit from column 17.
                        if (Saldenliste.Soll05 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll05;
                            Buchungssaetze.WjMonat = 5;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 5 credit from column 18, booked as a negative amount.
                        if (Saldenliste.Haben05 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben05 * -1;
                            Buchungssaetze.WjMonat = 5;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 6 debit from column 20.
                        if (Saldenliste.Soll06 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll06;
                            Buchungssaetze.WjMonat = 6;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 6 credit from column 21.
                        if (Saldenliste.Haben06 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben06 * -1;
                            Buchungssaetze.WjMonat = 6;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 7 debit from column 23.
                        if (Saldenliste.Soll07 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll07;
                            Buchungssaetze.WjMonat = 7;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 7 credit from column 24. Example: 3.75 becomes -3.75.
                        if (Saldenliste.Haben07 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben07 * -1;
                            Buchungssaetze.WjMonat = 7;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 8 debit from column 26.
                        if (Saldenliste.Soll08 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll08;
                            Buchungssaetze.WjMonat = 8;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 8 credit from column 27.
                        if (Saldenliste.Haben08 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben08 * -1;
                            Buchungssaetze.WjMonat = 8;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 9 debit from column 29.
                        if (Saldenliste.Soll09 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll09;
                            Buchungssaetze.WjMonat = 9;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 9 credit from column 30, with its sign reversed.
                        if (Saldenliste.Haben09 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben09 * -1;
                            Buchungssaetze.WjMonat = 9;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 10 debit from column 32, with a document number ending in "_10".
                        if (Saldenliste.Soll10 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll10;
                            Buchungssaetze.WjMonat = 10;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 10 credit from column 33.
                        if (Saldenliste.Haben10 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben10 * -1;
                            Buchungssaetze.WjMonat = 10;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 11 debit from column 35.
                        if (Saldenliste.Soll11 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll11;
                            Buchungssaetze.WjMonat = 11;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 11 credit from column 36.
                        if (Saldenliste.Haben11 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben11 * -1;
                            Buchungssaetze.WjMonat = 11;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 12 debit from column 38, dated through BuchungsMonat(12).
                        if (Saldenliste.Soll12 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Soll12;
                            Buchungssaetze.WjMonat = 12;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                        // Month 12 credit from column 39, the last posting that can come from one
                        // row.
                        if (Saldenliste.Haben12 != 0)
                        {
                            Buchungssaetze = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssaetze.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssaetze.BUCHUNGSKREIS = buchungskreis;
                            Buchungssaetze.BUCHUNGSSL = "4";

                            Buchungssaetze.AltKonto = alt_konto;
                            Buchungssaetze.KONTO = konto;
                            Buchungssaetze.UKONTO_KONTO = ukonto_konto;
                            Buchungssaetze.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            Buchungssaetze.BETRAG = Saldenliste.Haben12 * -1;
                            Buchungssaetze.WjMonat = 12;
                            Buchungssaetze.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssaetze.WjMonat)).ToShortDateString();
                            Buchungssaetze.KaldenderJahrMonat = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssaetze.KaldenderJahrJahr = DateTime.Parse(Buchungssaetze.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssaetze.BELEGDATUM = Buchungssaetze.BUCHUNGSDATUMTAG;
                            Buchungssaetze.BELEGNR = Buchungssaetze.KONTO + "_" + Buchungssaetze.WjMonat;
                            Buchungssaetze.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssaetze);
                        }
                    }
                    #endregion
                }
                catch (Exception exc)
                {
                    if (Buchungssaetze.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data once all rows are done.
            stringsSaldenlisteDatei.Clear();
        }

        /// <summary>
        /// Builds the yearly balance records for personal accounts, dated at the end of the
        /// financial year and set against the clearing account.
        /// </summary>
        private void SaldenlistePersonenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the personal-account balance list with the same column layout as the
            // balance-list postings.
            var stringsSaldenlisteDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsSaldenlisteDatei.Skip(1))
            {
                Zeile++;
                // One Saldo per row. It ends up in the debtor or the creditor balance list.
                Saldo Saldenliste = new Saldo();

                // A short row shows a message and ends the method. The balances read so far stay
                // in their lists but are not sorted.
                if (line.Length < 50)
                {
                    MessageBox.Show("Die Saldenliste Personenkonten beinhaltet nicht alle Monate eines Jahres." +
                        "\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlistePersonenkonten", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                try
                {
                    #region Jahressalden
                    // Balances are dated with Wj_Ende, while master records use Wj_Beginn.
                    Saldenliste.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Saldenliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Every yearly balance gets the clearing account from faktoren as its
                    // counter-account.
                    Saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // The account column must be an integer. Text such as a sum row throws and
                    // asks the user.
                    Saldenliste.AltKonto = Convert.ToInt64(line[0]).ToString();
                    // Converted with the personal-account converter, as in the master-data
                    // readers.
                    Saldenliste.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Saldenliste.AltKonto, faktoren.KrWechselAktiv);
                    // Receives the converted number as Int64, the old number and faktoren. A
                    // non-numeric result throws and leads to the row dialog.
                    Saldenliste.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldenliste.KONTO), Saldenliste.AltKonto, faktoren);
                    Saldenliste.BEZEICHNUNG = line[1];

                    // Month m is read from columns 3m+2 and 3m+3. The opening values come from
                    // columns 2 to 4.
                    if (!string.IsNullOrEmpty(line[2])) { Saldenliste.EbSoll = Convert.ToDouble(line[2]); }
                    if (!string.IsNullOrEmpty(line[3])) { Saldenliste.EbHaben = Convert.ToDouble(line[3]); }
                    if (!string.IsNullOrEmpty(line[4])) { Saldenliste.EbSaldo = Convert.ToDouble(line[4]); }

                    if (!string.IsNullOrEmpty(line[5])) { Saldenliste.Soll01 = Convert.ToDouble(line[5]); }
                    if (!string.IsNullOrEmpty(line[6])) { Saldenliste.Haben01 = Convert.ToDouble(line[6]); }

                    if (!string.IsNullOrEmpty(line[8])) { Saldenliste.Soll02 = Convert.ToDouble(line[8]); }
                    if (!string.IsNullOrEmpty(line[9])) { Saldenliste.Haben02 = Convert.ToDouble(line[9]); }

                    if (!string.IsNullOrEmpty(line[11])) { Saldenliste.Soll03 = Convert.ToDouble(line[11]); }
                    if (!string.IsNullOrEmpty(line[12])) { Saldenliste.Haben03 = Convert.ToDouble(line[12]); }

                    if (!string.IsNullOrEmpty(line[14])) { Saldenliste.Soll04 = Convert.ToDouble(line[14]); }
                    if (!string.IsNullOrEmpty(line[15])) { Saldenliste.Haben04 = Convert.ToDouble(line[15]); }

                    if (!string.IsNullOrEmpty(line[17])) { Saldenliste.Soll05 = Convert.ToDouble(line[17]); }
                    if (!string.IsNullOrEmpty(line[18])) { Saldenliste.Haben05 = Convert.ToDouble(line[18]); }

                    if (!string.IsNullOrEmpty(line[20])) { Saldenliste.Soll06 = Convert.ToDouble(line[20]); }
                    if (!string.IsNullOrEmpty(line[21])) { Saldenliste.Haben06 = Convert.ToDouble(line[21]); }

                    if (!string.IsNullOrEmpty(line[23])) { Saldenliste.Soll07 = Convert.ToDouble(line[23]); }
                    if (!string.IsNullOrEmpty(line[24])) { Saldenliste.Haben07 = Convert.ToDouble(line[24]); }


                    if (!string.IsNullOrEmpty(line[26])) { Saldenliste.Soll08 = Convert.ToDouble(line[26]); }
                    if (!string.IsNullOrEmpty(line[27])) { Saldenliste.Haben08 = Convert.ToDouble(line[27]); }

                    if (!string.IsNullOrEmpty(line[29])) { Saldenliste.Soll09 = Convert.ToDouble(line[29]); }
                    if (!string.IsNullOrEmpty(line[30])) { Saldenliste.Haben09 = Convert.ToDouble(line[30]); }

                    if (!string.IsNullOrEmpty(line[32])) { Saldenliste.Soll10 = Convert.ToDouble(line[32]); }
                    if (!string.IsNullOrEmpty(line[33])) { Saldenliste.Haben10 = Convert.ToDouble(line[33]); }

                    if (!string.IsNullOrEmpty(line[35])) { Saldenliste.Soll11 = Convert.ToDouble(line[35]); }
                    if (!string.IsNullOrEmpty(line[36])) { Saldenliste.Haben11 = Convert.ToDouble(line[36]); }

                    if (!string.IsNullOrEmpty(line[38])) { Saldenliste.Soll12 = Convert.ToDouble(line[38]); }
                    if (!string.IsNullOrEmpty(line[39])) { Saldenliste.Haben12 = Convert.ToDouble(line[39]); }

                    // The totals are rounded to 2 decimals to remove floating-point noise from
                    // twelve additions.
                    Saldenliste.JvkzSoll = Math.Round((Saldenliste.Soll01 + Saldenliste.Soll02 + Saldenliste.Soll03 + Saldenliste.Soll04 + Saldenliste.Soll05 + Saldenliste.Soll06 +
                                                            Saldenliste.Soll07 + Saldenliste.Soll08 + Saldenliste.Soll09 + Saldenliste.Soll10 + Saldenliste.Soll11 + Saldenliste.Soll12), 2);

                    // Example: credits of 10.00 in each of three months and zero elsewhere sum to
                    // 30.00.
                    Saldenliste.JvkZHaben = Math.Round((Saldenliste.Haben01 + Saldenliste.Haben02 + Saldenliste.Haben03 + Saldenliste.Haben04 + Saldenliste.Haben05 + Saldenliste.Haben06 +
                                                            Saldenliste.Haben07 + Saldenliste.Haben08 + Saldenliste.Haben09 + Saldenliste.Haben10 + Saldenliste.Haben11 + Saldenliste.Haben12), 2);

                    // The yearly movement leaves out the opening balance. Debits 50.00 and credits
                    // 70.00 give -20.00.
                    Saldenliste.JahrBewegung = Math.Round((Saldenliste.JvkzSoll - Saldenliste.JvkZHaben), 2);
                    // Example: opening balance 100.00, yearly debits 50.00 and yearly credits
                    // 30.00 give an end balance of 120.00 and a yearly movement of 20.00.
                    Saldenliste.EndSaldo = Math.Round((Saldenliste.EbSaldo + Saldenliste.JvkzSoll - Saldenliste.JvkZHaben), 2);
                    #endregion
                    // Everything below the creditor lower limit counts as a debtor, including
                    // numbers below the debtor range.
                    if (Convert.ToInt64(Saldenliste.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        // Example: with a creditor lower limit of 70000, account 69999 goes to the
                        // debtor list and 70000 to the creditor list.
                        Saldenliste.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldenliste);
                    }
                    else
                    {
                        // Everything from the creditor lower limit upwards counts as a creditor,
                        // including numbers above the creditor range.
                        Saldenliste.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldenliste);
                    }
                }
                catch (Exception exc)
                {
                    if (Saldenliste.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            stringsSaldenlisteDatei.Clear();

            // Both lists are sorted by numeric account after all rows are read. Returns from the
            // row dialog skip the sorting.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Builds the yearly balance records for general-ledger accounts. The column layout and the
        /// totals are the same as for personal accounts.
        /// </summary>
        private void SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the same general-ledger balance list that Sachkonten uses for master data.
            var stringsSaldenlisteDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsSaldenlisteDatei.Skip(1))
            {
                Zeile++;
                Saldo Saldenliste = new Saldo();

                // A short row ends the method with a message. The balances already added are kept
                // but not sorted.
                if (line.Length < 50)
                {
                    MessageBox.Show("Die Saldenliste beinhaltet nicht alle Monate eines Jahres." +
                        "\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlisteSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                try
                {
                    #region Jahressalden
                    // Dated with the end of the financial year, like the personal-account
                    // balances.
                    Saldenliste.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Saldenliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // TypKonto is fixed to "S". No range test is made for these balances.
                    Saldenliste.TypKonto = "S";
                    Saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // Column 0 is converted straight to Int64, so "01200" becomes "1200" and text
                    // throws.
                    Saldenliste.AltKonto = Convert.ToInt64(line[0]).ToString();
                    // Conversion uses the general-ledger converter, which can return a dotted
                    // number.
                    Saldenliste.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Saldenliste.AltKonto, faktoren.KrWechselAktiv);

                    // A dotted sub-account number such as "1200.3" keeps only the main account
                    // here. Balances are not split by sub-account.
                    string[] konvertiertesKonto = Saldenliste.KONTO.Split('.');
                    if (konvertiertesKonto.Length > 1)
                    {
                        Saldenliste.KONTO = konvertiertesKonto[0];
                    }

                    // Called with the main account only, after any sub-account part has been cut
                    // off.
                    Saldenliste.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldenliste.KONTO), Saldenliste.AltKonto, faktoren);
                    Saldenliste.BEZEICHNUNG = line[1];

                    // The opening values in columns 2 to 4 and the monthly pairs follow the layout
                    // of the personal-account list.
                    if (!string.IsNullOrEmpty(line[2])) { Saldenliste.EbSoll = Convert.ToDouble(line[2]); }
                    if (!string.IsNullOrEmpty(line[3])) { Saldenliste.EbHaben = Convert.ToDouble(line[3]); }
                    if (!string.IsNullOrEmpty(line[4])) { Saldenliste.EbSaldo = Convert.ToDouble(line[4]); }

                    if (!string.IsNullOrEmpty(line[5])) { Saldenliste.Soll01 = Convert.ToDouble(line[5]); }
                    if (!string.IsNullOrEmpty(line[6])) { Saldenliste.Haben01 = Convert.ToDouble(line[6]); }

                    if (!string.IsNullOrEmpty(line[8])) { Saldenliste.Soll02 = Convert.ToDouble(line[8]); }
                    if (!string.IsNullOrEmpty(line[9])) { Saldenliste.Haben02 = Convert.ToDouble(line[9]); }

                    if (!string.IsNullOrEmpty(line[11])) { Saldenliste.Soll03 = Convert.ToDouble(line[11]); }
                    if (!string.IsNullOrEmpty(line[12])) { Saldenliste.Haben03 = Convert.ToDouble(line[12]); }

                    if (!string.IsNullOrEmpty(line[14])) { Saldenliste.Soll04 = Convert.ToDouble(line[14]); }
                    if (!string.IsNullOrEmpty(line[15])) { Saldenliste.Haben04 = Convert.ToDouble(line[15]); }

                    if (!string.IsNullOrEmpty(line[17])) { Saldenliste.Soll05 = Convert.ToDouble(line[17]); }
                    if (!string.IsNullOrEmpty(line[18])) { Saldenliste.Haben05 = Convert.ToDouble(line[18]); }

                    if (!string.IsNullOrEmpty(line[20])) { Saldenliste.Soll06 = Convert.ToDouble(line[20]); }
                    if (!string.IsNullOrEmpty(line[21])) { Saldenliste.Haben06 = Convert.ToDouble(line[21]); }

                    if (!string.IsNullOrEmpty(line[23])) { Saldenliste.Soll07 = Convert.ToDouble(line[23]); }
                    if (!string.IsNullOrEmpty(line[24])) { Saldenliste.Haben07 = Convert.ToDouble(line[24]); }


                    if (!string.IsNullOrEmpty(line[26])) { Saldenliste.Soll08 = Convert.ToDouble(line[26]); }
                    if (!string.IsNullOrEmpty(line[27])) { Saldenliste.Haben08 = Convert.ToDouble(line[27]); }

                    if (!string.IsNullOrEmpty(line[29])) { Saldenliste.Soll09 = Convert.ToDouble(line[29]); }
                    if (!string.IsNullOrEmpty(line[30])) { Saldenliste.Haben09 = Convert.ToDouble(line[30]); }

                    if (!string.IsNullOrEmpty(line[32])) { Saldenliste.Soll10 = Convert.ToDouble(line[32]); }
                    if (!string.IsNullOrEmpty(line[33])) { Saldenliste.Haben10 = Convert.ToDouble(line[33]); }

                    if (!string.IsNullOrEmpty(line[35])) { Saldenliste.Soll11 = Convert.ToDouble(line[35]); }
                    if (!string.IsNullOrEmpty(line[36])) { Saldenliste.Haben11 = Convert.ToDouble(line[36]); }

                    if (!string.IsNullOrEmpty(line[38])) { Saldenliste.Soll12 = Convert.ToDouble(line[38]); }
                    if (!string.IsNullOrEmpty(line[39])) { Saldenliste.Haben12 = Convert.ToDouble(line[39]); }

                    // The yearly totals and the rounding match the personal-account balances.
                    Saldenliste.JvkzSoll = Math.Round((Saldenliste.Soll01 + Saldenliste.Soll02 + Saldenliste.Soll03 + Saldenliste.Soll04 + Saldenliste.Soll05 + Saldenliste.Soll06 +
                                                            Saldenliste.Soll07 + Saldenliste.Soll08 + Saldenliste.Soll09 + Saldenliste.Soll10 + Saldenliste.Soll11 + Saldenliste.Soll12), 2);

                    Saldenliste.JvkZHaben = Math.Round((Saldenliste.Haben01 + Saldenliste.Haben02 + Saldenliste.Haben03 + Saldenliste.Haben04 + Saldenliste.Haben05 + Saldenliste.Haben06 +
                                                            Saldenliste.Haben07 + Saldenliste.Haben08 + Saldenliste.Haben09 + Saldenliste.Haben10 + Saldenliste.Haben11 + Saldenliste.Haben12), 2);

                    Saldenliste.JahrBewegung = Math.Round((Saldenliste.JvkzSoll - Saldenliste.JvkZHaben), 2);
                    // Example: opening -50.00, debits 20.00 and credits 70.00 give an end balance
                    // of -100.00.
                    Saldenliste.EndSaldo = Math.Round((Saldenliste.EbSaldo + Saldenliste.JvkzSoll - Saldenliste.JvkZHaben), 2);
                    #endregion

                    // Every row that parses is added. Unlike the personal-account balances, there
                    // is no split by account type.
                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldenliste);
                }
                catch (Exception exc)
                {
                    if (Saldenliste.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            stringsSaldenlisteDatei.Clear();

            // Sorted numerically after the last row.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the open debtor items. Column 0 is the account, 1 the name, 2 the document number,
        /// 4 the document date, 7 the invoice amount, 8 the payment and 9 the text.
        /// </summary>
        private void OffenePostenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Read with the same separator and encoding as the other files. Row 0 is skipped as
            // the header.
            var stringsOpDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsOpDatei.Skip(1))
            {
                Zeile++;
                // A new record per row, so a skipped row leaves nothing behind.
                OffenerPosten OPposten = new OffenerPosten();
                try
                {
                    // Open items are dated with today's date, not with a date from the export.
                    OPposten.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
                    OPposten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // AltKonto is column 0 as read.
                    OPposten.AltKonto = line[0];
                    // Converted through the personal-account converter. A dotted result keeps its
                    // main part only.
                    OPposten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(OPposten.AltKonto, faktoren.KrWechselAktiv);
                    string[] konvertiertesKonto = OPposten.KONTO.Split('.');
                    if (konvertiertesKonto.Length > 1)
                    {
                        OPposten.KONTO = konvertiertesKonto[0];
                    }
                    // The main account is passed as Int64. A non-numeric result throws and leads
                    // to the row dialog.
                    OPposten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(OPposten.KONTO), OPposten.AltKonto, faktoren);
                    // Column 1 gives the short name, and column 2 the document number for debtors.
                    OPposten.KURZBEZ = line[1];
                    OPposten.BELEGNR = line[2];
                    // The document date is kept as the text from column 4.
                    OPposten.BELEGDATUM = line[4];
                    // An empty invoice cell is not converted, and BetragRechnung keeps the value a
                    // new OffenerPosten starts with.
                    if (!string.IsNullOrEmpty(line[7]))
                    {
                        // Converted with the current culture, like the other amounts in this
                        // class.
                        OPposten.BetragRechnung = Convert.ToDouble(line[7]);
                    }
                    if (!string.IsNullOrEmpty(line[8]))
                    {
                        OPposten.BetragZahlung = Convert.ToDouble(line[8]);
                    }
                    // The open amount is the invoice minus the payment, rounded to 2 decimals. For
                    // example, 119.00 - 19.00 gives 100.00. Items that are fully settled are
                    // skipped.
                    OPposten.BETRAG = Math.Round((OPposten.BetragRechnung - OPposten.BetragZahlung), 2);

                    if (OPposten.BETRAG == 0)
                        continue;

                    // The text comes from column 9 as it stands.
                    OPposten.BUCHUNGSTEXT = line[9];
                    // Debtor items are set against the debtor open-item clearing account from
                    // faktoren.
                    OPposten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
                    // Every debtor open item gets key "90".
                    OPposten.BUCHUNGSSL = "90";

                    // Each item is added both to the debtor list and to the combined list, so it
                    // appears in both.
                    thirdPartyProvidersImport.ListeOpDebitoren.Add(OPposten);
                    thirdPartyProvidersImport.ListeOffenePosten.Add(OPposten);
                }
                catch (Exception exc)
                {
                    if (OPposten.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data after the last row.
            stringsOpDatei.Clear();
        }

        /// <summary>
        /// Same as OffenePostenDebitoren, except that the document number comes from column 5
        /// instead of column 2.
        /// </summary>
        private void OffenePostenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The creditor open-item list shares the debtor layout except for the document-number
            // column.
            var stringsOpDatei = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile = 0;
            foreach (var line in stringsOpDatei.Skip(1))
            {
                Zeile++;
                OffenerPosten OPposten = new OffenerPosten();
                try
                {
                    // Dated with today's date, as the debtor items are.
                    OPposten.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
                    OPposten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    OPposten.AltKonto = line[0];
                    // Converted through the personal-account converter, and a dotted result keeps
                    // only the part before the dot.
                    OPposten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(OPposten.AltKonto, faktoren.KrWechselAktiv);
                    string[] konvertiertesKonto = OPposten.KONTO.Split('.');
                    if (konvertiertesKonto.Length > 1)
                    {
                        OPposten.KONTO = konvertiertesKonto[0];
                    }
                    // Receives the main account as Int64. Non-numeric results throw and go to the
                    // row dialog.
                    OPposten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(OPposten.KONTO), OPposten.AltKonto, faktoren);
                    OPposten.KURZBEZ = line[1];
                    // The creditor list takes the document number from column 5, and column 2 is
                    // not read.
                    OPposten.BELEGNR = line[5];
                    OPposten.BELEGDATUM = line[4];
                    if (!string.IsNullOrEmpty(line[7]))
                    {
                        OPposten.BetragRechnung = Convert.ToDouble(line[7]);
                    }
                    if (!string.IsNullOrEmpty(line[8]))
                    {
                        OPposten.BetragZahlung = Convert.ToDouble(line[8]);
                    }
                    // Example: invoice 500.00 and an empty payment cell give 500.00. A full
                    // payment gives 0 and the item is skipped.
                    OPposten.BETRAG = Math.Round((OPposten.BetragRechnung - OPposten.BetragZahlung), 2);

                    if (OPposten.BETRAG == 0)
                        continue;

                    OPposten.BUCHUNGSTEXT = line[9];
                    // Creditor items are set against the creditor open-item clearing account from
                    // faktoren.
                    OPposten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                    // Creditor open items get the same key "90" as debtor items.
                    OPposten.BUCHUNGSSL = "90";

                    // Added to the creditor list and to the combined list, so each item appears in
                    // both.
                    thirdPartyProvidersImport.ListeOpKreditoren.Add(OPposten);
                    thirdPartyProvidersImport.ListeOffenePosten.Add(OPposten);
                }
                catch (Exception exc)
                {
                    if (OPposten.ErrorResult(exc, Zeile).ToString() == "OK") continue;
                    else return;
                }
            }
            // Releases the row data once the loop completes.
            stringsOpDatei.Clear();
        }

        /// <summary>
        /// Starts as true on each new instance, and the setter lets the caller change it.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Windows-1252 is used for every CSV read in this class, both here and through
        /// PrepareData.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
    }
}
