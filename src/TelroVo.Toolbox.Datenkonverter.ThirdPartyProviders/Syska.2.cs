/*
 * Reads a third-party accounting export, made of semicolon-separated text files plus an index.xml
 * that describes their columns, and turns it into client data, account master data, postings and
 * balance lists on a ThirdPartyProvidersImport object. CanConvert and
 * MandantenstammAusWirtschaftsjahr run before the import: the first accepts a file set only when
 * the required files are present, and the second builds one client record with chart parameters
 * from the company-data and account files. DatenEinlesen drives the import itself. It picks the
 * data files, has DatenfelderErmitteln map column names to positions, and then runs the readers in
 * a fixed order. The readers share those column maps and the Dict_Beschriftungen field, so the
 * master-data readers must run before Saldenliste. When a row fails in a reader, an error dialog
 * on the row object decides: OK skips the row, and any other answer ends that reader.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Windows.Forms;
    using System.Xml;
    using TelroVo.Toolbox.Common.Parameter;

    /// <summary>
    /// Import provider for the Syska export set. It reads fibu_firmendaten.txt, fibu_konto.txt,
    /// fibu_belegzeile.txt and fibu_periodensaldo.txt. Column positions come from index.xml. The
    /// fixed-value properties below tell the shared import form which options this provider offers
    /// and which it pre-checks.
    /// </summary>
    public class Syska : IThirdPartyProvider
    {
        /// <summary>
        /// Needs no setup. encoding and Dict_Beschriftungen get their starting values from field
        /// initializers, and the settable flags start at their type defaults until the caller
        /// assigns them.
        /// </summary>
        public Syska()
        {
        }

        public string Aufbereitungsart
        {
            // The postings take the clearing-account (Verrechnungskonto) as counter account. In
            // Buchungen, and in the monthly postings of Buchungen_Saldenliste, every
            // non-balance-carryforward line gets faktoren.Neu_Skr_VerrechnungsKonto as GEGENKONTO.
            get { return "Verrechnungskonto"; }
        }

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Together with Steuerschluessel_Verwaltung, this reports that the provider offers neither
        /// controlling nor tax-key administration. None of the readers below fills fields for
        /// either of them.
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
        /// This is the only option flag with a setter. It starts as true, so the Aufbereitung
        /// control is offered unless the caller switches it off after construction.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// The chk_ getters come in Enabled/Checked pairs that the import form reads. Asset
        /// accounting and open-item lists are disabled and unchecked, and no reader here produces
        /// them. Client, postings, debtors, ledger accounts, creditors and balance lists are
        /// enabled and pre-checked. DatenEinlesen later tests the matching faktoren flags, not
        /// these getters, so the user's final choice is what counts during the import.
        /// </summary>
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

        public bool chk_Mandant_Enabled
        {
            get { return true; }
        }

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
            get { return true; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Reports document preparation as not offered. No reader here touches documents or
        /// attachments.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        /// <summary>
        /// Reported as true. Buchungen is the reader in this class that fills free fields on the
        /// postings it creates.
        /// </summary>
        public bool FreieFelder
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Reported as true. Apart from this getter, the posting readers here ask
        /// kontenrahmen_Alt.SkipKonto_Check for an account before mapping it, and they drop every
        /// account it flags without a notice.
        /// </summary>
        public bool skipKonten_Standard
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Prefix handling is reported as unavailable: the getters that follow disable and uncheck
        /// both prefix options and return 0 for both prefix values. The debtor and creditor readers
        /// still test faktoren.Praefix_Personen_Voranstellen, so any prefix comes from the Faktoren
        /// object and not from these values.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get { return false; }
        }

        /// <summary>
        /// Every file in this provider is read with this encoding. It defaults to UTF-8 and the
        /// caller can replace it before reading starts.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Maps a new account number to its short description. Debitorenstamm, Kreditorenstamm and
        /// Sachkontenstamm fill it, and Saldenliste reads it, so the master-data readers must run
        /// first. When a number occurs more than once, the first description is kept. The
        /// dictionary is an instance field and is never cleared, so entries from an earlier run on
        /// the same instance remain.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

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

        public string NameDerKlasse
        {
            // Returns the type name, for example
            // "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Syska". The Provider field in
            // MandantenstammAusWirtschaftsjahr takes only the part after the last dot.
            get { return ToString(); }
        }

        /// <summary>
        /// Returns true only when the given paths include company data, journal lines, account
        /// master and index.xml. The first three are matched by substring, so prefixed names such
        /// as "x_fibu_konto.txt" also count. index.xml must match the file name exactly, ignoring
        /// case. An empty list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // File names are lowercased before matching, so FIBU_KONTO.TXT counts as well. The
            // balance file fibu_periodensaldo.txt is not required here, even though DatenEinlesen
            // reads it. When it is absent, DatenEinlesen shows a message instead of rejecting the
            // set.
            string FremdanbieterInfos_FirmenDaten = "fibu_firmendaten.txt";
            string FremdanbieterInfos_Buchungen = "fibu_belegzeile.txt";
            string FremdanbieterInfos_Konto = "fibu_konto.txt";
            string FremdanbieterInfos_IndexXML = "index.xml";

            bool _result_Firmendaten = false;
            bool _result_Buchungen = false;
            bool _result_Konto = false;
            bool _result_IndexXML = false;

            // FileInfo only splits the path into its parts. The file is never opened, so a listed
            // path counts even when nothing exists there.
            foreach (string info in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(info);

                // Every path is tested against all four names, and the flags can only change from
                // false to true. So one matching path per name is enough, and the order of the
                // paths does not change the result.
                if (fi.Name.ToLower().Contains(FremdanbieterInfos_FirmenDaten)) _result_Firmendaten = true;
                if (fi.Name.ToLower().Contains(FremdanbieterInfos_Buchungen)) _result_Buchungen = true;
                if (fi.Name.ToLower().Contains(FremdanbieterInfos_Konto)) _result_Konto = true;
                if (fi.Name.ToLower().Equals(FremdanbieterInfos_IndexXML)) _result_IndexXML = true;

            }

            // All four must be present. Any single missing file rejects the whole set.
            return _result_Firmendaten && _result_Buchungen && _result_Konto && _result_IndexXML;
        }

        /// <summary>
        /// Builds a new one-element list on every call, so callers cannot change a shared list.
        /// SetControls reads this list, so a name added here is accepted there too.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            List<String> embeddedProviderName = new List<string>();
            embeddedProviderName.Add("Syska");

            return embeddedProviderName;
        }

        /// <summary>
        /// Returns true when ProviderName matches one of the names in EmbeddedProvider exactly,
        /// including case.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool _result = false;

            var result = EmbeddedProvider();
            // Stops at the first equal name. With the single entry that EmbeddedProvider returns,
            // one comparison decides the result.
            foreach (var name in result)
            {
                if (name == ProviderName)
                {
                    _result = true;
                    break;
                }
            }

            return _result;
        }

        /// <summary>
        /// Builds the client master data for one period folder. It always returns a list with
        /// exactly one Mandantenstamm. When the check fails or several years are found, that entry
        /// has Result set to false.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // This Analyse instance runs the manual check. It is then read again through
            // ErrorResult, MehrereJahreGefunden and ListNeuesVerzeichnis, so those reads see
            // whatever state the same object holds after the check.
            Analyse Ana = new Analyse();
            List<Mandantenstamm> mastamList = new List<Mandantenstamm>();

            #region MANDANTEN ERMITTELN

            // Declared outside the try so that the company-data block can assign it. Only its
            // DirectoryName is used, and it becomes PathOriginalFibu.
            FileInfo SachkontenInfo;

            // This is the single record the method returns. Every branch writes into it, and the
            // catch in the client block swaps it for a new instance.
            Mandantenstamm mastam = new Mandantenstamm();

            // Only manual detection runs the provider check. Any other ErkennungArt value treats
            // the folder as already accepted.
            if (ErkennungArt == "manuell") Ana.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mastam);
            else mastam.Result = true;


            if (!mastam.Result)
            {
                // When the check failed and the error dialog is not confirmed with OK, execution
                // still falls through to the client-file lookup below and returns mastam.
                if (Ana.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // When the failed-check dialog is confirmed with OK, the record is returned at
                    // once with Result false, and no file in the folder is read.
                    mastamList.Add(mastam);
                    return mastamList;
                }
            }
            else
            {
                // When the analysis has split a multi-year export into separate folders, the user
                // must pick one. Nothing is read, and an empty client number with Result false is
                // returned.
                if (Ana.MehrereJahreGefunden)
                {
                    // Joins the split folder paths into one text, one path per line, for the
                    // message. If ListNeuesVerzeichnis is empty, the message shows no paths, but
                    // the method still returns early.
                    string Clone_NewDir = string.Empty;
                    foreach (string Dir in Ana.ListNeuesVerzeichnis)
                    {
                        Clone_NewDir += Dir + "\r\n";
                    }

                    MessageBox.Show("Die Jahre wurden im Ordner \r\n\r\n" + Clone_NewDir +
                                    "\r\naufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Information);

                    mastam.Mandantennummer = string.Empty;
                    mastam.Result = false;
                    mastamList.Add(mastam);
                    return mastamList;
                }
                else
                {
                    #region MANDANT
                    try
                    {
                        List<string> _SachkontenPath = new List<string>();
                        // Searches subfolders too. When several company-data files exist, only the
                        // first one found is used.
                        _SachkontenPath = Directory.EnumerateFiles(PathZeitraum, "fibu_firmendaten.txt".ToLower(), SearchOption.AllDirectories).ToList();

                        // When there is no company-data file, this block sets nothing and mastam
                        // keeps only its Result. The chart block below still runs, so chart
                        // parameters can exist without any name or address.
                        if (_SachkontenPath.Count > 0)
                        {
                            SachkontenInfo = new FileInfo(_SachkontenPath.FirstOrDefault());

                            // Only the first line is read, and the fields are split on ';' with
                            // the quotes removed. The columns used are fixed here: 5 for the name,
                            // 7 for the city, 9 for the postal code and 14 for the tax number. A
                            // shorter line throws, and the catch below then replaces mastam with
                            // an empty instance.
                            string[] rowsSachkonten = File.ReadAllLines(_SachkontenPath.FirstOrDefault(), encoding).ToList().FirstOrDefault().Split(';');

                            // Kurzbezeichnung and Name1 both come from column 5, so the short
                            // description always equals the full name from the company-data line.
                            mastam.Kurzbezeichnung = rowsSachkonten[5].Replace("\"", "");
                            mastam.Name1 = rowsSachkonten[5].Replace("\"", "");
                            mastam.Plz = rowsSachkonten[9].Replace("\"", "");
                            mastam.Ort = rowsSachkonten[7].Replace("\"", "");
                            mastam.SteuerNummer = rowsSachkonten[14].Replace("\"", "");
                            mastam.PathOriginalFibu = SachkontenInfo.DirectoryName;
                            // Keeps only the text after the last dot of NameDerKlasse, which drops
                            // the namespace and leaves the bare type name.
                            mastam.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        // Resetting mastam also drops the Result flag set earlier, so the returned
                        // entry then carries the default values of a new Mandantenstamm.
                        mastam = new Mandantenstamm();
                    }
                    #endregion MANDANT

                    #region SKR
                    // Derives the chart-of-accounts parameters from the account master. Any
                    // failure in this block is swallowed, and the values are left as set so far.
                    try
                    {
                        List<string> _KontoPath = new List<string>();
                        List<string> _KontoValueList = new List<string>();

                        // Each list gets one entry per matching person account, holding the digit
                        // count of its number. Repeated lengths stay repeated, so the lists also
                        // show how often each length occurs. For example, two debtors "10001" and
                        // "10002" put 5 twice into both debit lists.
                        List<int> _ListForMovingNumbersPersonetSoll = new List<int>();
                        List<int> _ListForMovingNumbersSachkontenSoll = new List<int>();
                        List<int> _ListForMovingNumbersPersonetHaben = new List<int>();

                        // Searches subfolders too. Only the first file found, _KontoPath[0], is
                        // read below, even when the enumeration returns several.
                        _KontoPath = Directory.EnumerateFiles(PathZeitraum, "fibu_konto.txt".ToLower(), SearchOption.AllDirectories).ToList();

                        if (_KontoPath.Count > 0)
                        {
                            // Each of these stays an empty string when no ledger account matches
                            // its prefix, and it is passed to SkrParameter empty. A missing bank
                            // account, for instance, does not stop the other scans.
                            string _bank = string.Empty;
                            string _edrAbschluss = string.Empty;
                            string _edr = string.Empty;
                            string _wareneingang = string.Empty;
                            string _kasse = string.Empty;
                            string _sachkonto = string.Empty;
                            string _lieferanten = string.Empty;

                            // Column positions in fibu_konto.txt: 10 holds the account
                            // description, 5 the account number, and 6 (used literally below) the
                            // account type. "ko" marks a general-ledger account, "de" a debtor and
                            // "ke" a creditor.
                            int _edv_PosDToken = 10;
                            int _edv_PosKZ = 5;

                            // Skip(1) drops the header line.
                            _KontoValueList = File.ReadAllLines(_KontoPath[0], encoding).ToList().Skip(1).ToList();

                            // Each scan below takes the first "ko" account whose lowercase
                            // description starts with the given prefix, then stops. If no account
                            // matches, the value stays an empty string. Parsing through Int64
                            // strips leading zeros, for example "01200" becomes "1200". A number
                            // with a decimal part such as "1200.0" throws here, and that aborts
                            // the whole block.
                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                // Column 6 is written as a literal, while the number and
                                // description columns go through the two variables. A line with
                                // fewer than 11 fields makes ElementAt throw, which ends the whole
                                // chart block for every later scan as well.
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    // Quotes are removed before Convert.ToInt64. A number that
                                    // holds letters makes that conversion throw, with the same
                                    // block-ending effect as a decimal part.
                                    _bank = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _bank = Convert.ToString(Convert.ToInt64(_bank));
                                    break;
                                }
                            }

                            // Looks for descriptions starting with "ford. a. lief. u. leist.". The
                            // number found becomes the second value passed to SkrParameter.
                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("ford. a. lief. u. leist."))
                                {
                                    _edrAbschluss = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _edrAbschluss = Convert.ToString(Convert.ToInt64(_edrAbschluss));
                                    break;
                                }
                            }

                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                // The "geldtransit" prefix is stored in _wareneingang. Renaming
                                // the variable or the prefix changes which SkrParameter argument
                                // it fills.
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    _wareneingang = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _wareneingang = Convert.ToString(Convert.ToInt64(_wareneingang));
                                    break;
                                }
                            }

                            // StartsWith matches the prefix only. A description such as
                            // "kassenbestand" also matches "kasse", and the first such account in
                            // file order wins.
                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    _kasse = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _kasse = Convert.ToString(Convert.ToInt64(_kasse));
                                    break;
                                }
                            }

                            // The prefix "edv-" includes the hyphen, so a description that starts
                            // with "edv" followed by a space does not match this scan.
                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("edv-"))
                                {
                                    _edr = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _edr = Convert.ToString(Convert.ToInt64(_edr));
                                    break;
                                }
                            }

                            // Looks for descriptions starting with "svkonto sach". The number
                            // found is the sixth value passed to SkrParameter.
                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("svkonto sach"))
                                {
                                    _sachkonto = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _sachkonto = Convert.ToString(Convert.ToInt64(_sachkonto));
                                    break;
                                }
                            }

                            // The last scan looks for "verb. a. lief. u. leist.". Its result is
                            // the final value passed to SkrParameter.
                            for (int i = 0; i < _KontoValueList.Count; i++)
                            {
                                if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&
                                    _KontoValueList[i].Split(';').ElementAt(_edv_PosDToken).Replace("\"", string.Empty).ToLower().StartsWith("verb. a. lief. u. leist."))
                                {
                                    _lieferanten = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);
                                    _lieferanten = Convert.ToString(Convert.ToInt64(_lieferanten));
                                    break;
                                }
                            }

                            // The argument order is fixed by SkrParameter. Note that _kasse is
                            // passed before _edr, the reverse of the order in which they are
                            // scanned.
                            mastam.SkrParameter(mastam, _bank, _edrAbschluss, _wareneingang, _kasse, _edr, _sachkonto, _lieferanten);

                            if (_KontoValueList.Count > 0)
                            {
                                for (int i = 0; i < _KontoValueList.Count; i++)
                                {
                                    // This pass collects only person accounts. Every type not
                                    // starting with "ko" is visited, but only "de" and "ke" add
                                    // lengths.
                                    if (!_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().StartsWith("ko"))
                                    {
                                        string _cleareEdvNumber = _KontoValueList[i].Split(';').ElementAt(_edv_PosKZ).Replace("\"", string.Empty);

                                        // Teste, falls die Kontonummer noch zb 60100.0 am Ende hat.
                                        double _null;
                                        // Normalises numbers such as "60100.0" to "60100" so the
                                        // length counts digits only. ToString uses the current
                                        // culture, and so does TryParse, so a comma-decimal locale
                                        // reads the value differently.
                                        if (double.TryParse(_cleareEdvNumber, out _null))
                                        {
                                            _cleareEdvNumber = _null.ToString();
                                        }

                                        // The length of a debtor number goes into both the
                                        // ledger-debit list and the person-debit list. The length
                                        // of a creditor number goes into the person-credit list
                                        // and also the person-debit list. Example: debtor "10001"
                                        // adds 5 to the SachkontenSoll list and the PersonetSoll
                                        // list.
                                        if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("de")) // Debitor
                                        {
                                            _ListForMovingNumbersSachkontenSoll.Add(_cleareEdvNumber.Length);
                                            _ListForMovingNumbersPersonetSoll.Add(_cleareEdvNumber.Length);
                                        }
                                        else if (_KontoValueList[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ke")) // Kreditor
                                        {
                                            _ListForMovingNumbersPersonetHaben.Add(_cleareEdvNumber.Length);
                                            _ListForMovingNumbersPersonetSoll.Add(_cleareEdvNumber.Length);
                                        }
                                    }
                                }
                            }

                            // Personen_Laengen takes the lists in the order ledger-debit,
                            // person-credit, person-debit, which differs from the order in which
                            // they are declared.
                            mastam.Personen_Laengen(mastam, _ListForMovingNumbersSachkontenSoll, _ListForMovingNumbersPersonetHaben, _ListForMovingNumbersPersonetSoll);
                        }

                        _KontoPath.Clear();
                        _KontoValueList.Clear();
                    }
                    catch (Exception)
                    {

                    }
                    #endregion SKR
                }
            }
            #endregion MANDANTEN ERMITTELN
            #region MANDANTENSTAMM
            // Muss am Ende ausgeführt werden, da es auf den ermittelten Überwerte zurück greifen muss.
            List<string> _MandantenPath = new List<string>();
            // Read last because the stored client file builds on the values set above. Only the
            // exact name dtb_mandant2.csv is matched, in any subfolder.
            _MandantenPath = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            // When no dtb_mandant2.csv exists anywhere under PathZeitraum, the record is returned
            // exactly as the blocks above built it.
            if (_MandantenPath.Count > 0)
            {
                // Receives every matching path, not only the first, together with the record it
                // updates.
                mastam.MandantenstammGespeichert(mastam, _MandantenPath);
            }
            #endregion MANDANTENSTAMM
            // Example of a full run: the check passes, one year is found, and both files exist.
            // The entry then carries name, postal code, city, tax number, the chart parameters
            // from the account file and the person-number lengths.
            mastamList.Add(mastam);
            return mastamList;
        }

        /// <summary>
        /// Entry point for the data import. It locates the source files, loads the column layout
        /// from index.xml and reads the master data. It then reads either postings or balance-list
        /// postings, and finally the balance list. Order matters: master data fills
        /// Dict_Beschriftungen before Saldenliste looks up descriptions in it.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;

            // An empty path after the scan means either that the file was not found or that its
            // option is unchecked. In both cases the matching reader is skipped below.
            string _SchlüsselDateiPath_Konto = string.Empty;
            string _SchlüsselDateiPath_Buchungen = string.Empty;
            string _SchlüsselDateiPath_Saldenliste = string.Empty;

            // When a folder holds several matching files, the last one enumerated wins, because
            // each match overwrites the path.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);

                // Lowercasing plus Contains accepts names in any case and with prefixes, the same
                // rule CanConvert applies.
                string compare = fi.Name.ToLower();

                // The else-if chain gives each file at most one role, tested in the order account,
                // journal, balance.
                if (compare.Contains("fibu_konto.txt")) // Sachkonten, Debitoren, Kreditoren
                {
                    // The account file is kept when any of the three master-data options is
                    // checked. All three readers then run, whichever options are ticked.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                        _SchlüsselDateiPath_Konto = fi.FullName;
                }
                else if (compare.Contains("fibu_belegzeile.txt")) // Buchungen
                {
                    // An unchecked option leaves the path empty even when the file exists, and
                    // that switches off the reader.
                    if (faktoren.Chk_Buchungen)
                        _SchlüsselDateiPath_Buchungen = fi.FullName;
                }
                else if (compare.Contains("fibu_periodensaldo.txt")) // Saldenliste
                {
                    // Buchungen_Saldenliste and Saldenliste both depend on this path. Unchecking
                    // balance lists therefore also stops mode-1 postings and leads to the
                    // missing-file message at the end.
                    if (faktoren.Chk_Saldenlisten)
                        _SchlüsselDateiPath_Saldenliste = fi.FullName;
                }

            }

            // Spalten in abhängigkeit der idx xml Datei
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Runs after the column maps are built. If Dict_Kontenplan is empty, all three readers
            // skip every row, so neither master data nor descriptions for Saldenliste come out.
            if (!string.IsNullOrEmpty(_SchlüsselDateiPath_Konto))
            {
                // All three readers parse the same file and keep only their own account type.
                // Their order decides Dict_Beschriftungen: a number first seen as a debtor keeps
                // the debtor's description even if it also appears as a creditor or ledger
                // account.
                Debitorenstamm(_SchlüsselDateiPath_Konto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Kreditorenstamm(_SchlüsselDateiPath_Konto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Sachkontenstamm(_SchlüsselDateiPath_Konto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Mode 0 builds postings from the journal lines. Mode 1 builds them from the period
            // balances. Any other value creates no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // In mode 0, a missing journal file creates no postings and shows no message.
                // Opening postings can still come from Saldenliste.
                if (!string.IsNullOrEmpty(_SchlüsselDateiPath_Buchungen)) Buchungen(_SchlüsselDateiPath_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // In mode 1 the opening and monthly postings come from the balance file.
                // Saldenliste then adds no opening postings of its own, because it builds them
                // only in mode 0.
                if (!string.IsNullOrEmpty(_SchlüsselDateiPath_Saldenliste)) Buchungen_Saldenliste(_SchlüsselDateiPath_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Die Saldovorträge werden sowohl aus der Saldenliste und der Buchungszeile gezogen. Je nach EBFIB erstellung.

            if (!string.IsNullOrEmpty(_SchlüsselDateiPath_Saldenliste)) Saldenliste(_SchlüsselDateiPath_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            else MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Stop);

        }

        /// <summary>
        /// Builds the column-name-to-index maps for the three data files from the VariableLength
        /// children of each matching Table node in index.xml. Every call replaces all three maps.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // New maps replace any from an earlier call. When no index.xml is found, they stay
            // empty, every reader skips all of its rows, and this method shows no message.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            // Namen der Dateien

            string idxXml = "index.xml";

            List<string> _idxList = new List<string>();
            // Searches the import folder and all its subfolders. Only the first index.xml found is
            // loaded.
            _idxList = Directory.EnumerateFiles(faktoren.Path_Import, idxXml.ToLower(), SearchOption.AllDirectories).ToList();

            if (_idxList.Count > 0)
            {
                // Despite its type, this wraps the path of the first index.xml found. FullName is
                // that file path, and Path.Combine with one argument returns it unchanged.
                DirectoryInfo dirInfo = new DirectoryInfo(_idxList.First());

                // The else branch below gives the only message for a found path that is not an
                // existing file.
                if (File.Exists(Path.Combine(dirInfo.FullName)))
                {
                    XmlDocument doc = new XmlDocument();
                    // With no resolver, the loader fetches no external DTDs or entities.
                    doc.XmlResolver = null;

                    try
                    {
                        // Malformed XML or an unreadable file throws here. The outer catch handles
                        // it, reports it and empties the maps.
                        doc.Load(Path.Combine(dirInfo.FullName));
                        XmlNode myNode;

                        // The XPath takes Table elements at any depth below any Media element.
                        // Each Table is then tested in turn against the three file names.
                        foreach (XmlNode _element in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            #region KONTO
                            // The account file is matched by exact name. The journal and balance
                            // files below are matched by substring. An empty URL element matches
                            // none of them. A Table without URL throws, and the outer catch then
                            // ends the whole parse.
                            if ((_element.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("fibu_konto.txt"))
                            {
                                myNode = _element.SelectSingleNode("VariableLength");

                                try
                                {
                                    // n counts every child node, including those without a Name,
                                    // so indices line up with column positions in the data file.
                                    // If a Name lookup throws, the continue skips the increment,
                                    // and the columns after it shift down by one.
                                    int n = 0;

                                    // ChildNodes are walked in document order, and that order sets
                                    // the positions. For example, with three named children A, B
                                    // and C, C maps to index 2.
                                    foreach (XmlNode _node in myNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        // Jeder node gibt das letze Attribute an, welches auch genutzt werden wird.
                                        try
                                        {
                                            // A child without a Name element gives null here, so
                                            // reading InnerText throws into the catch below.
                                            datenfeld.Feld = _node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // When a column name appears twice, the first position is
                                        // kept.
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld)) thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, n);

                                        n++;

                                    }
                                }
                                catch (Exception)
                                {
                                    // A Table without VariableLength moves on to the next Table.
                                    // The match tests for the other two files are then skipped for
                                    // this node.
                                    continue;
                                }

                            }
                            #endregion
                            #region BUCHUNGEN
                            // The journal map is built with the same counting and duplicate rules
                            // as the account map above.
                            if ((_element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_belegzeile.txt"))
                            {
                                myNode = _element.SelectSingleNode("VariableLength");

                                try
                                {
                                    int n = 0;

                                    foreach (XmlNode _node in myNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        // Jeder node gibt das letze Attribute an, welches auch genutzt werden wird.
                                        try
                                        {
                                            datenfeld.Feld = _node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld)) thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, n);

                                        n++;

                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region SALDENLISTE
                            // Dict_Saldenliste serves both balance readers, Buchungen_Saldenliste
                            // and Saldenliste. If it stays empty, both skip every row.
                            if ((_element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_periodensaldo.txt"))
                            {
                                myNode = _element.SelectSingleNode("VariableLength");

                                try
                                {
                                    int n = 0;

                                    foreach (XmlNode _node in myNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        // Jeder node gibt das letze Attribute an, welches auch genutzt werden wird.
                                        try
                                        {
                                            datenfeld.Feld = _node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld)) thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, n);

                                        n++;
                                    }
                                }
                                catch (Exception)
                                {

                                }
                            }
                            #endregion

                        }
                    }
                    catch (Exception ex)
                    {
                        // This message reports the failure. The maps are then emptied, so all
                        // the readers skip every row.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        thirdPartyProvidersImport.Dict_Kontenplan.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Saldenliste.Clear();
                    }


                }
                else
                {
                    // The maps stay empty in this case, so after this message the readers produce
                    // nothing.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }

                _idxList.Clear();
            }

        }

        /// <summary>
        /// Reads debtor master data, taking rows whose c_kontoart is "de". Accounts are converted
        /// to the new chart and range-checked, then added to ListeStammDebitoren sorted by number.
        /// A user cancel in a dialog ends the method early, without sorting.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Whether PrepareData drops the header row cannot be seen here. A header row would
            // have c_kontoart set to its column name, so it fails the type filter anyway.
            List<String[]> allTheLinesSplit = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int watch = 0;
            foreach (var row in allTheLinesSplit)
            {
                // A new account object is made per row. Only rows that pass every check are added,
                // so a skipped row leaves nothing in the lists.
                Personenkonto _Personenkonto = new Personenkonto();
                // The 1-based row counter is passed to the error dialog.
                watch++;

                try
                {
                    int i_end;

                    // If the map has no c_kontoart column, every row is skipped and no debtor is
                    // read.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_kontoart", out i_end))
                    {
                        // The value has its quotes removed and is lowercased, so "DE" and "de"
                        // both count as debtor rows.
                        if (row[i_end].Replace("\"", "").ToLower() != "de") continue;

                        // Every debtor is dated to the fiscal-year start taken from faktoren,
                        // whatever date the source row carries.
                        _Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                        _Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_konto_left", out i_end))
                        {
                            _Personenkonto.AltKonto = row[i_end].Replace("\"", "");
                            // The prefix is applied before numeric normalisation. A prefix that is
                            // not numeric makes the TryParse below fail, and the prefixed text is
                            // then kept.
                            if (faktoren.Praefix_Personen_Voranstellen)
                                _Personenkonto.AltKonto = faktoren.Praefix_Debitor + _Personenkonto.AltKonto;

                            double _null;
                            // Strips a trailing ".0" and leading zeros, for example "010001.0"
                            // becomes "10001".
                            if (double.TryParse(_Personenkonto.AltKonto, out _null))
                            {
                                _Personenkonto.AltKonto = _null.ToString();
                            }

                            // The converter gets the normalised number and the chart-change flag.
                            // Its result is checked below only for being numeric.
                            _Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(_Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                            // A non-numeric result means the old account could not be mapped.
                            // Without a chart change, the account is listed as rejected. With a
                            // chart change, it is dropped silently.
                            if (!Double.TryParse(_Personenkonto.KONTO, out _null))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    _Personenkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_Personenkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv) continue;
                            }

                            // The multiplier is applied only when it is above 1. Example: 10001
                            // times 10 gives 100010. The range check below then compares the
                            // multiplied number.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                                _Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(_Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);

                            // Both bounds are inclusive. Example: with a range of 10000 to 69999
                            // and a multiplier of 10, the old number 10001 becomes 100010 and
                            // fails the upper bound.
                            if (Convert.ToInt64(_Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(_Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // An out-of-range account is reported. OK skips only this account;
                                // any other answer aborts the whole debtor import.
                                if (_Personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_Personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }

                        }
                        else continue; // Welches KOnto, wer konnte nicht ermittelt werden.

                        // Rows without a c_konto_left column were skipped above, so every debtor
                        // that gets this far has a KONTO.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name", out i_end))
                        {
                            // The same name fills KURZBEZ and BEZEICHNUNG. KURZBEZ is the value
                            // that later goes into Dict_Beschriftungen.
                            _Personenkonto.KURZBEZ = row[i_end].Replace("\"", "");
                            _Personenkonto.BEZEICHNUNG = row[i_end].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name2", out i_end))
                            _Personenkonto.BEZEICHNUNG2 = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_strasse", out i_end))
                            _Personenkonto.STRASSE = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_plz", out i_end))
                            _Personenkonto.PLZ = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ort", out i_end))
                            _Personenkonto.ORT = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_landid", out i_end))
                        {
                            // Every occurrence of "DE" is replaced, not only a whole code of "DE",
                            // so a value containing "DE" elsewhere changes too. The ISO code is
                            // taken from the raw value and only when it is exactly two characters
                            // long.
                            _Personenkonto.LAND = row[i_end].Replace("\"", "").Replace("DE", "D");

                            if (row[i_end].Replace("\"", "").Length == 2)
                                _Personenkonto.LandIsoCode = row[i_end].Replace("\"", "");

                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_tel", out i_end))
                            _Personenkonto.TELEFON1 = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_telefax", out i_end))
                            _Personenkonto.TELEFAX = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ustidnr", out i_end))
                            _Personenkonto.USTID = row[i_end].Replace("\"", "");

                        _Personenkonto.TypKonto = "D";

                        // Keyed by the final KONTO, after conversion and multiplier. Saldenliste
                        // later looks up descriptions by its own converted number, matched as
                        // exact text.
                        if (!Dict_Beschriftungen.ContainsKey(_Personenkonto.KONTO)) Dict_Beschriftungen.Add(_Personenkonto.KONTO, _Personenkonto.KURZBEZ);

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(_Personenkonto);
                    }

                }

                catch (Exception ex)
                {
                    // OK in the error dialog skips the row. Any other answer stops the import and
                    // leaves the list unsorted.
                    if (_Personenkonto.ErrorResult(ex, watch).ToString() == "OK") continue;
                    else return;

                }

            }

            allTheLinesSplit.Clear();

            // Debitoren nach Konto sotieren
            try
            {
                // Sorting fails if any KONTO is non-numeric, and the list then stays in file
                // order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Same flow as Debitorenstamm, for rows with c_kontoart "ke" and the creditor number
        /// range.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The account file is parsed again here. Each master-data reader reads and splits it
            // on its own.
            List<String[]> allTheLinesSplit = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int watch = 0;
            foreach (String[] row in allTheLinesSplit)
            {
                Personenkonto _Personenkonto = new Personenkonto();
                watch++;

                try
                {
                    int i_end;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_kontoart", out i_end))
                    {
                        // Only rows whose type is "ke", in any case, pass this filter.
                        if (row[i_end].Replace("\"", "").ToLower() != "ke") continue; // Kreditoren

                        _Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                        _Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_konto_left", out i_end))
                        {
                            _Personenkonto.AltKonto = row[i_end].Replace("\"", "");
                            if (faktoren.Praefix_Personen_Voranstellen)
                                _Personenkonto.AltKonto = faktoren.Praefix_Kreditor + _Personenkonto.AltKonto;

                            double _null;
                            if (double.TryParse(_Personenkonto.AltKonto, out _null))
                            {
                                _Personenkonto.AltKonto = _null.ToString();
                            }

                            _Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(_Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                            if (!Double.TryParse(_Personenkonto.KONTO, out _null))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    _Personenkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_Personenkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv) continue;
                            }

                            if (faktoren.Multiplikator_Personenkonten > 1)
                                _Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(_Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);

                            // Creditors are checked against the creditor range after the
                            // multiplier is applied. OK skips the account; any other answer
                            // aborts.
                            if (Convert.ToInt64(_Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(_Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (_Personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_Personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                        }
                        else continue; // Welches KOnto, wer konnte nicht ermittelt werden.

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name", out i_end))
                        {
                            _Personenkonto.KURZBEZ = row[i_end].Replace("\"", "");
                            _Personenkonto.BEZEICHNUNG = row[i_end].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name2", out i_end))
                            _Personenkonto.BEZEICHNUNG2 = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_strasse", out i_end))
                            _Personenkonto.STRASSE = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_plz", out i_end))
                            _Personenkonto.PLZ = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ort", out i_end))
                            _Personenkonto.ORT = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_landid", out i_end))
                        {
                            _Personenkonto.LAND = row[i_end].Replace("\"", "").Replace("DE", "D");

                            if (row[i_end].Replace("\"", "").Length == 2)
                                _Personenkonto.LandIsoCode = row[i_end].Replace("\"", "");

                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_tel", out i_end))
                            _Personenkonto.TELEFON1 = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_telefax", out i_end))
                            _Personenkonto.TELEFAX = row[i_end].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ustidnr", out i_end))
                            _Personenkonto.USTID = row[i_end].Replace("\"", "");

                        // "K" marks creditors, the same code Saldenliste gives creditor balances.
                        _Personenkonto.TypKonto = "K";

                        // A number that Debitorenstamm has already stored keeps the debtor's
                        // description, because debtors are read first.
                        if (!Dict_Beschriftungen.ContainsKey(_Personenkonto.KONTO)) Dict_Beschriftungen.Add(_Personenkonto.KONTO, _Personenkonto.KURZBEZ);

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(_Personenkonto);
                    }

                }
                catch (Exception ex)
                {
                    // Returning here also skips the sort below, so the creditors read so far stay
                    // in file order.
                    if (_Personenkonto.ErrorResult(ex, watch).ToString() == "OK") continue;
                    else return;

                }
            }

            allTheLinesSplit.Clear();

            // Kreditoren nach Konto sotieren
            try
            {
                // When a KONTO is not an integer string, OrderBy throws as the list is built, and
                // the empty catch keeps the unsorted list.
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Reads general-ledger accounts, with c_kontoart "ko", into ListeStammSachkonten.
        /// Sub-accounts written as "main.sub" are split so that the main number is kept and the
        /// sub-account caption is stored separately.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> allTheLinesSplit = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int watch = 0;
            foreach (String[] row in allTheLinesSplit)
            {
                // A fresh sub-account helper is made per row. It is used only when the mapped
                // number has a part after a dot.
                Sachkonto _Sachkonto = new Sachkonto();
                Unterkonto _Unterkonto = new Unterkonto();
                watch++;

                try
                {
                    int i_end;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_kontoart", out i_end))
                    {
                        // Only rows of type "ko" are ledger accounts here. All other types are
                        // left to the two person readers.
                        if (row[i_end].Replace("\"", "").ToLower() != "ko") continue; // Sachkonten

                        _Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                        _Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_konto_left", out i_end))
                        {
                            _Sachkonto.AltKonto = row[i_end].Replace("\"", "").ToString();

                            // Teste, falls die Kontonummer noch zb 60100.0 am Ende hat.
                            double _null;
                            if (double.TryParse(_Sachkonto.AltKonto, out _null))
                            {
                                _Sachkonto.AltKonto = _null.ToString();
                            }

                            // Ledger accounts go through the ledger converter, and no prefix or
                            // multiplier is applied in this reader.
                            _Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                            if (!Double.TryParse(_Sachkonto.KONTO, out _null))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    _Sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(_Sachkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv) continue;
                            }

                            // A mapped number of exactly "0" is dropped without any notice.
                            if (_Sachkonto.KONTO == "0") continue; // Welches Konto konnte nicht ermittelt werden.

                        }
                        else continue;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name", out i_end))
                        {
                            _Sachkonto.KURZBEZ = row[i_end].Replace("\"", "");
                            _Sachkonto.BEZEICHNUNG = row[i_end].Replace("\"", "");
                        }

                        #region Unterkontenplaung
                        // Unterkonto übernahme
                        string[] _NeuesKonto = _Sachkonto.KONTO.Split('.');
                        // Example: "4400.1" gives main account 4400 and sub-account "1". The
                        // description moves to the sub-account, and the main account keeps empty
                        // captions. The empty caption is also what goes into Dict_Beschriftungen
                        // for 4400, unless an earlier row already set one.
                        if (_NeuesKonto.Length > 1)
                        {
                            _Sachkonto.KONTO = _NeuesKonto[0];

                            // Anlegen der Unterkonten beschriftung im Steuerberater
                            _Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, _NeuesKonto[1], _Sachkonto.BEZEICHNUNG, _NeuesKonto[0]);
                            _Sachkonto.KURZBEZ = "";
                            _Sachkonto.BEZEICHNUNG = "";
                        }
                        #endregion Unterkontenplaung

                        double _kontoNummer;
                        // Only numeric main accounts are extended and kept. Non-numeric ones are
                        // rejected when there is no chart change and dropped silently when there
                        // is one.
                        if (double.TryParse(_Sachkonto.KONTO, out _kontoNummer))
                        {
                            // Called only for numeric main numbers. KONTO as it stands after this
                            // call is what goes into Dict_Beschriftungen and into the list.
                            _Sachkonto.Sachkonto_Nummern_Erweitern(_Sachkonto, faktoren);
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                _Sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(_Sachkonto);
                            }
                            // Ends the row in both cases, so a main number that is not numeric
                            // never reaches the list.
                            continue;
                        }

                        _Sachkonto.TypKonto = "S";

                        // Ledger accounts are read last, so a number that a debtor or creditor
                        // already took keeps that description.
                        if (!Dict_Beschriftungen.ContainsKey(_Sachkonto.KONTO)) Dict_Beschriftungen.Add(_Sachkonto.KONTO, _Sachkonto.KURZBEZ);

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(_Sachkonto);
                    }

                }
                catch (Exception ex)
                {
                    if (_Sachkonto.ErrorResult(ex, watch).ToString() == "OK") continue;
                    else return;

                }
            }

            allTheLinesSplit.Clear();

            // Sachkonten nach Konto sotieren
            try
            {
                // The sort works on main numbers only, because sub-accounts were cut to their main
                // number above.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Turns every journal line into one single-sided posting. The counter account is either a
        /// balance-carryforward account (key "7") or the clearing account (key "4"). Lines with
        /// zero amount or skipped accounts are dropped.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> allTheLinesSplit = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int watch = 0;
            foreach (String[] row in allTheLinesSplit)
            {
                // A new posting is made per line, and the catch reports the error on this line's
                // object.
                Buchung _Buchung = new Buchung();
                Unterkonto _unterkonto = new Unterkonto();
                watch++;

                try
                {
                    // MANDANT is set first, so a rejected line that goes to the notice list still
                    // carries the new client number.
                    _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Hauptkonto
                    int i_end;
                    // Without an i_konto column every line is skipped, and no postings come from
                    // the journal.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("i_konto", out i_end))
                    {
                        _Buchung.AltKonto = row[i_end].Replace("\"", "");
                        double _null;
                        if (double.TryParse(_Buchung.AltKonto, out _null))
                        {
                            _Buchung.AltKonto = _null.ToString();
                        }

                        bool sKonto = false;
                        // Skip lists are checked against the integer form when the value is
                        // numeric, so "1200.0" and "1200" match the same entry.
                        if (Double.TryParse(_Buchung.AltKonto, out _null))
                        {
                            // A value with a fraction, such as "1200.5", passes TryParse but makes
                            // Convert.ToInt64 throw, which sends the line to the error dialog.
                            sKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_Buchung.AltKonto).ToString());
                        }
                        else
                        {
                            sKonto = kontenrahmen_Alt.SkipKonto_Check(_Buchung.AltKonto);
                        }

                        // A skipped account produces neither a posting nor a notice, so the line
                        // disappears without a trace.
                        if (sKonto) 
                            continue;

                        // Ermitteln_Konto returns the mapped number, which is stored as text. The
                        // same call can set Abgelehnt, which is tested next.
                        _Buchung.KONTO = _Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();

                        // Rejected lines go to the notice list for the user and create no posting.
                        if (_Buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_Buchung); continue; }

                    }
                    else continue;

                    // Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("i_gegenkonto", out i_end))
                    {
                        _Buchung.AltGegenkonto = row[i_end].Replace("\"", "");
                        _Buchung.BU_FREIESFELD1 = _Buchung.AltGegenkonto;
                        // The original counter account is kept only in the free fields: the raw
                        // value in field 1 and the mapped value in field 2. The real GEGENKONTO is
                        // set further below.
                        _Buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(_Buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }

                    // Period-based dates are overwritten by d_beleg below whenever that column
                    // exists. The period only decides the date when there is no receipt-date
                    // column.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("si_periode", out i_end))
                    {
                        // A period that is not an integer makes Convert.ToInt32 throw. This
                        // happens before d_beleg is read, so the line goes to the error dialog
                        // even when a receipt date exists.
                        _Buchung.WjMonat = Convert.ToInt32(row[i_end].Replace("\"", string.Empty));

                        // The date from BuchungsMonat is kept as a short date string and parsed
                        // back for month and year. Both steps use the current culture.
                        _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                        _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("d_beleg", out i_end))
                    {
                        // BELEGDATUM keeps the text as read. Convert.ToDateTime parses it with the
                        // current culture, and a date it cannot read throws into the error dialog.
                        _Buchung.BELEGDATUM = row[i_end].Replace("\"", "");
                        // The check runs before the booking date is replaced by the receipt date.
                        _Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(_Buchung.BELEGDATUM), faktoren);

                        // After this, WjMonat holds the calendar month of the receipt, not the
                        // fiscal period. Example: receipt 15.03. gives WjMonat 3, even when the
                        // fiscal year does not start in January.
                        _Buchung.BUCHUNGSDATUMTAG = _Buchung.BELEGDATUM;

                        _Buchung.WjMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month;
                        _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("c_urbelegid", out i_end))
                    {
                        _Buchung.BELEGNR = row[i_end].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("c_buchtext", out i_end))
                    {
                        // Semicolons in the text become hyphens, so the text holds no field
                        // separator of the input format.
                        _Buchung.BUCHUNGSTEXT = row[i_end].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("c_sollhabenkz", out i_end))
                    {
                        // Only quotes are removed from the flag. The amount step below lowercases
                        // it and checks it for "h".
                        _Buchung.BetragVorzeichen = row[i_end].Replace("\"", "").Replace(";", "-");
                    }
                    // An empty amount is skipped here, so BETRAG stays 0 and the line is dropped
                    // below. The value is parsed with the current culture.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("eur_betrag", out i_end) && !string.IsNullOrEmpty(row[i_end].Replace("\"", "")))
                    {
                        _Buchung.BETRAG = Convert.ToDouble(row[i_end].Replace("\"", ""));

                        // "h" (credit) makes the amount negative. Example: 100 with "h" gives
                        // -100, which goes into BetragHaben. Any other flag keeps the sign, and
                        // the amount goes into BetragSoll.
                        if (_Buchung.BetragVorzeichen.ToLower().Equals("h")) _Buchung.BETRAG = (_Buchung.BETRAG) * -1;

                        // After the sign step, a negative amount goes to BetragHaben and any other
                        // amount to BetragSoll. The other side keeps its default.
                        if (_Buchung.BETRAG < 0)
                            _Buchung.BetragHaben = _Buchung.BETRAG;
                        else
                            _Buchung.BetragSoll = _Buchung.BETRAG;
                    }

                    // Lines with no amount column, an empty amount or an amount of 0 end here
                    // without a posting.
                    if (_Buchung.BETRAG == 0) continue;

                    // A line that touches a carryforward account becomes a carryforward posting
                    // against that account. Ledger is tested first, then debtor, then creditor.
                    // The counter account is compared in its raw form, without chart conversion. A
                    // non-numeric counter account throws, and the line goes to the error dialog.
                    if (Convert.ToInt64(_Buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(_Buchung.AltGegenkonto) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // Key "7" marks carryforward postings, and BetragSaldovortrag repeats the
                        // signed amount.
                        _Buchung.BUCHUNGSSL = "7";
                        _Buchung.BetragSaldovortrag = _Buchung.BETRAG;
                        _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    }
                    else if (Convert.ToInt64(_Buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(_Buchung.AltGegenkonto) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        _Buchung.BUCHUNGSSL = "7";
                        _Buchung.BetragSaldovortrag = _Buchung.BETRAG;
                        _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                    }
                    else if (Convert.ToInt64(_Buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(_Buchung.AltGegenkonto) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        _Buchung.BUCHUNGSSL = "7";
                        _Buchung.BetragSaldovortrag = _Buchung.BETRAG;
                        _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                    }
                    else
                    {
                        // All other lines post against the clearing account with key "4", and
                        // BetragSaldovortrag keeps its default.
                        _Buchung.BUCHUNGSSL = "4";
                        _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);

                }
                catch (Exception ex)
                {
                    if (_Buchung.ErrorResult(ex, watch).ToString() == "OK") continue;
                    else return;
                }
            }
            allTheLinesSplit.Clear();
        }

        /// <summary>
        /// Builds postings from period balances instead of journal lines. Per account this gives
        /// one opening posting (key "7") and, for each of months 1 to 12, up to one debit and one
        /// credit posting against the clearing account (key "4"). Carryforward accounts themselves
        /// are skipped.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> allTheLinesSplit = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int watch = 0;
            foreach (String[] row in allTheLinesSplit)
            {
                // Each row gives one Saldo that holds the amounts. This first Buchung serves only
                // to map the account.
                Saldo _Saldo = new Saldo();
                Buchung _Buchung = new Buchung();
                Unterkonto _unterkonto = new Unterkonto();
                watch++;
                // Always 0. Every generated posting gets booking circle 0.
                int _cnKontenKreis = 0; // Monate
                // These three hold the mapped account for every posting that the row produces.
                string _chkAltKonto = string.Empty;
                string _chkKonto = string.Empty;
                string _chkUKonto = string.Empty;

                try
                {
                    // Hauptkonto
                    int i_end;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("i_konto", out i_end))
                    {
                        _Buchung.AltKonto = row[i_end].Replace("\"", string.Empty);

                        double _null;
                        if (double.TryParse(_Buchung.AltKonto, out _null))
                        {
                            _Buchung.AltKonto = _null.ToString();
                        }

                        bool sKonto = false;
                        if (Double.TryParse(_Buchung.AltKonto, out _null))
                        {
                            sKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_Buchung.AltKonto).ToString());
                        }
                        else
                        {
                            sKonto = kontenrahmen_Alt.SkipKonto_Check(_Buchung.AltKonto);
                        }

                        if (sKonto)
                            continue;

                        _Buchung.KONTO = _Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();

                        if (_Buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_Buchung); continue; }

                        // These values are saved because _Buchung is replaced by a fresh object
                        // for every generated posting below.
                        _chkAltKonto = _Buchung.AltKonto;
                        _chkKonto = _Buchung.KONTO;
                        // UKONTO_KONTO is read from the object Ermitteln_Konto ran on, so the
                        // generated postings carry its sub-account value.
                        _chkUKonto = _Buchung.UKONTO_KONTO;

                        // The test compares text, so KONTO must equal the decimal form of a
                        // configured carryforward number exactly. Carryforward accounts produce no
                        // postings at all in this reader.
                        if (_Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || _Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || _Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) continue;


                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_eroeff", out i_end))
                    {
                        _Saldo.EbSaldo = Convert.ToDouble(row[i_end].Replace("\"", ""));

                        if (_Saldo.EbSaldo < 0)
                            _Saldo.EbHaben = _Saldo.EbSaldo * -1;
                        else
                            _Saldo.EbSoll = _Saldo.EbSaldo;
                    }

                    // A month column missing from the map leaves that sum at 0, and no posting is
                    // made for it.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_1", out i_end))
                        _Saldo.Soll01 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_2", out i_end))
                        _Saldo.Soll02 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_3", out i_end))
                        _Saldo.Soll03 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_4", out i_end))
                        _Saldo.Soll04 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_5", out i_end))
                        _Saldo.Soll05 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_6", out i_end))
                        _Saldo.Soll06 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_7", out i_end))
                        _Saldo.Soll07 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_8", out i_end))
                        _Saldo.Soll08 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_9", out i_end))
                        _Saldo.Soll09 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_10", out i_end))
                        _Saldo.Soll10 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_11", out i_end))
                        _Saldo.Soll11 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_12", out i_end))
                        _Saldo.Soll12 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_13", out i_end))
                        _Saldo.Soll13 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    // Period 13 is folded into month 12. Example: Soll12 100 plus Soll13 20 gives
                    // Soll12 120.
                    _Saldo.Soll12 = _Saldo.Soll12 + _Saldo.Soll13;
                    _Saldo.Soll13 = 0;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_1", out i_end))
                        _Saldo.Haben01 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_2", out i_end))
                        _Saldo.Haben02 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_3", out i_end))
                        _Saldo.Haben03 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_4", out i_end))
                        _Saldo.Haben04 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_5", out i_end))
                        _Saldo.Haben05 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_6", out i_end))
                        _Saldo.Haben06 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_7", out i_end))
                        _Saldo.Haben07 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_8", out i_end))
                        _Saldo.Haben08 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_9", out i_end))
                        _Saldo.Haben09 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_10", out i_end))
                        _Saldo.Haben10 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_11", out i_end))
                        _Saldo.Haben11 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_12", out i_end))
                        _Saldo.Haben12 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_13", out i_end))
                        _Saldo.Haben13 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    // Credit sums are folded the same way, so period-13 credits become month-12
                    // postings.
                    _Saldo.Haben12 = _Saldo.Haben12 + _Saldo.Haben13;
                    _Saldo.Haben13 = 0;


                    // This is always non-empty here, because every path that leaves it empty ends
                    // with continue above.
                    if (!string.IsNullOrEmpty(_chkKonto))
                    {
                        #region Saldovortrag
                        // A zero opening balance produces no opening posting, but the monthly
                        // blocks below still run.
                        if (_Saldo.EbSaldo != 0)
                        {
                            // A new Buchung is made for every generated posting, so no two list
                            // entries share an object.
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            // The generated postings take the new client number and booking circle
                            // 0 from this method, not values read from the row.
                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "7";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            // The counter account is chosen from the old account multiplied, not
                            // the converted one. Up to the ledger upper bound it is a ledger
                            // account. Inside the debtor range (with the person multiplier) it is
                            // a debtor. Anything else counts as a creditor. An old account that is
                            // not numeric throws, and the row is then skipped or the import
                            // aborted by the error dialog.
                            if (Convert.ToInt64(_Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            else if (Convert.ToInt64(_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(_Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            else
                                _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                            // The signed opening balance is posted as it stands; negative means
                            // credit.
                            _Buchung.BETRAG = _Saldo.EbSaldo;

                            // The opening posting is dated to fiscal month 1, the same date as the
                            // month-1 movement postings.
                            _Buchung.WjMonat = 1;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            // The receipt number is the account plus the fiscal month, for example
                            // "1200_1". The opening posting and both month-1 postings share this
                            // number.
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        #endregion
                        #region Monatsvorträge aus Saldenliste
                        // Months 1 to 12 repeat one pattern. The debit sum is posted as it stands
                        // and the credit sum negated, both against the clearing account and dated
                        // through BuchungsMonat for that fiscal month. A month with both sides at
                        // 0 produces nothing.
                        if (_Saldo.Soll01 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            // Key "4" is used for every monthly movement posting, while only the
                            // opening posting above uses "7".
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Example: Soll01 250.00 gives a posting with BETRAG 250.00 on the
                            // account, against the clearing account, in fiscal month 1.
                            _Buchung.BETRAG = _Saldo.Soll01;

                            // This is a fiscal month. BuchungsMonat turns it into a date, and the
                            // calendar month and year are taken from that date.
                            _Buchung.WjMonat = 1;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        // Credit sums are stored as positive values and posted negated, for
                        // example Haben01 50 gives BETRAG -50.
                        if (_Saldo.Haben01 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben01 * -1;

                            _Buchung.WjMonat = 1;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll02 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll02;

                            // Example: Soll02 80.00 and Haben02 30.00 give two postings in fiscal
                            // month 2, one of +80.00 and one of -30.00, and both carry the receipt
                            // number "<KONTO>_2".
                            _Buchung.WjMonat = 2;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben02 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben02 * -1;

                            _Buchung.WjMonat = 2;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll03 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll03;

                            // From month 2 on, a receipt number is shared only by the debit and
                            // credit postings of the same month, never with the opening posting.
                            _Buchung.WjMonat = 3;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben03 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            _Buchung.BETRAG = _Saldo.Haben03 * -1;
                            _Buchung.WjMonat = 3;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll04 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll04;

                            _Buchung.WjMonat = 4;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben04 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben04 * -1;

                            _Buchung.WjMonat = 4;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll05 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll05;

                            // Example for month 5: Soll05 0 and Haben05 12.50 give a single
                            // posting of -12.50 dated through BuchungsMonat(5).
                            _Buchung.WjMonat = 5;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben05 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben05 * -1;

                            _Buchung.WjMonat = 5;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll06 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll06;

                            _Buchung.WjMonat = 6;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben06 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben06 * -1;

                            _Buchung.WjMonat = 6;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll07 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll07;

                            _Buchung.WjMonat = 7;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben07 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben07 * -1;

                            _Buchung.WjMonat = 7;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll08 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll08;

                            _Buchung.WjMonat = 8;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben08 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben08 * -1;

                            _Buchung.WjMonat = 8;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll09 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll09;

                            _Buchung.WjMonat = 9;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben09 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben09 * -1;

                            _Buchung.WjMonat = 9;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll10 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll10;

                            _Buchung.WjMonat = 10;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben10 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben10 * -1;

                            _Buchung.WjMonat = 10;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Soll11 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll11;

                            _Buchung.WjMonat = 11;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben11 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Haben11 * -1;

                            _Buchung.WjMonat = 11;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        // Soll12 already includes period 13, as folded in above.
                        if (_Saldo.Soll12 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            _Buchung.BETRAG = _Saldo.Soll12;

                            _Buchung.WjMonat = 12;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        if (_Saldo.Haben12 != 0)
                        {
                            _Buchung = new Buchung();
                            _unterkonto = new Unterkonto();

                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = _cnKontenKreis;
                            _Buchung.BUCHUNGSSL = "4";

                            _Buchung.AltKonto = _chkAltKonto;
                            _Buchung.KONTO = _chkKonto;
                            _Buchung.UKONTO_KONTO = _chkUKonto;
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Example: Haben12 30.00 plus a folded Haben13 of 5.00 gives one
                            // posting with BETRAG -35.00 in fiscal month 12.
                            _Buchung.BETRAG = _Saldo.Haben12 * -1;

                            _Buchung.WjMonat = 12;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _Buchung.BELEGDATUM = _Buchung.BUCHUNGSDATUMTAG;
                            _Buchung.BELEGNR = _Buchung.KONTO + "_" + _Buchung.WjMonat;
                            _Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                        #endregion
                    }



                }
                catch (Exception ex)
                {
                    // A throw in the middle of a row leaves the postings already added for that
                    // row in the list. OK then moves on to the next row.
                    if (_Buchung.ErrorResult(ex, watch).ToString() == "OK") continue;
                    else return;
                }
            }
            allTheLinesSplit.Clear();
        }

        /// <summary>
        /// Builds the balance lists for ledger, debtor and creditor accounts from the period
        /// balances. In mode 0 it also creates one opening-balance posting per account with a
        /// non-zero opening balance. At the end all three lists are sorted by account number.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> allTheLinesSplit = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int watch = 0;
            foreach (String[] row in allTheLinesSplit)
            {
                // One Saldo per row, added to exactly one of the three balance lists unless the
                // row throws first.
                Saldo _Saldo = new Saldo();
                Buchung _Buchung = new Buchung();
                Unterkonto _unterkonto = new Unterkonto();
                watch++;

                try
                {
                    // Balances are dated to the fiscal-year end, while their opening postings
                    // below use the fiscal-year start.
                    _Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende; // kann noch den letzen Tag ziehen.
                    // Every balance gets the clearing account as counter account, whatever its
                    // type.
                    _Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    _Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Hauptkonto
                    int i_end;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("i_konto", out i_end))
                    {
                        // The raw text stays in AltKonto and is used again when the opening
                        // postings are built below.
                        _Saldo.AltKonto = row[i_end].Replace("\"", "");
                        // The old account must be an integer string; "1200.0" throws here, and the
                        // row then goes to the error dialog. This differs from the other readers,
                        // which normalise through double first.
                        _Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(_Saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

                        // Only the main account of "main.sub" is kept, so sub-account balances
                        // share the main account number.
                        string[] _NeuesKonto = _Saldo.KONTO.Split('.');
                        if (_NeuesKonto.Length > 1)
                            _Saldo.KONTO = _NeuesKonto[0];

                        // Receives the main number as an integer and the raw old number. A KONTO
                        // that is not an integer string makes Convert.ToInt64 throw before the
                        // call.
                        _Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(_Saldo.KONTO), _Saldo.AltKonto, faktoren);
                    }
                    else continue;

                    // Unlike Buchungen_Saldenliste, this reader excludes no account, so
                    // carryforward accounts also get balance entries.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_eroeff", out i_end))
                    {
                        _Saldo.EbSaldo = Convert.ToDouble(row[i_end].Replace("\"", ""));

                        if (_Saldo.EbSaldo < 0)
                            _Saldo.EbHaben = _Saldo.EbSaldo * -1;
                        else
                            _Saldo.EbSoll = _Saldo.EbSaldo;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_1", out i_end))
                        _Saldo.Soll01 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_2", out i_end))
                        _Saldo.Soll02 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_3", out i_end))
                        _Saldo.Soll03 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_4", out i_end))
                        _Saldo.Soll04 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_5", out i_end))
                        _Saldo.Soll05 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_6", out i_end))
                        _Saldo.Soll06 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_7", out i_end))
                        _Saldo.Soll07 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_8", out i_end))
                        _Saldo.Soll08 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_9", out i_end))
                        _Saldo.Soll09 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_10", out i_end))
                        _Saldo.Soll10 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_11", out i_end))
                        _Saldo.Soll11 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_12", out i_end))
                        _Saldo.Soll12 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_13", out i_end))
                        _Saldo.Soll13 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    // The same period-13 folding as in Buchungen_Saldenliste, so the yearly sums
                    // below still cover all 13 periods.
                    _Saldo.Soll12 = _Saldo.Soll12 + _Saldo.Soll13;
                    _Saldo.Soll13 = 0;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_1", out i_end))
                        _Saldo.Haben01 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_2", out i_end))
                        _Saldo.Haben02 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_3", out i_end))
                        _Saldo.Haben03 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_4", out i_end))
                        _Saldo.Haben04 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_5", out i_end))
                        _Saldo.Haben05 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_6", out i_end))
                        _Saldo.Haben06 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_7", out i_end))
                        _Saldo.Haben07 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_8", out i_end))
                        _Saldo.Haben08 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_9", out i_end))
                        _Saldo.Haben09 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_10", out i_end))
                        _Saldo.Haben10 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_11", out i_end))
                        _Saldo.Haben11 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_12", out i_end))
                        _Saldo.Haben12 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_13", out i_end))
                        _Saldo.Haben13 = Convert.ToDouble(row[i_end].Replace("\"", ""));
                    _Saldo.Haben12 = _Saldo.Haben12 + _Saldo.Haben13;
                    _Saldo.Haben13 = 0;


                    // The yearly debit sum of months 1 to 12, with month 12 already holding period
                    // 13.
                    _Saldo.JvkzSoll = Math.Round(
                           (_Saldo.Soll01 + _Saldo.Soll02 + _Saldo.Soll03 + _Saldo.Soll04 +
                            _Saldo.Soll05 + _Saldo.Soll06 + _Saldo.Soll07 + _Saldo.Soll08 +
                            _Saldo.Soll09 + _Saldo.Soll10 + _Saldo.Soll11 + _Saldo.Soll12), 2);

                    // The yearly credit sum, kept positive. JahrBewegung subtracts it from the
                    // debit sum.
                    _Saldo.JvkZHaben = Math.Round(
                           (_Saldo.Haben01 + _Saldo.Haben02 + _Saldo.Haben03 + _Saldo.Haben04 +
                            _Saldo.Haben05 + _Saldo.Haben06 + _Saldo.Haben07 + _Saldo.Haben08 +
                            _Saldo.Haben09 + _Saldo.Haben10 + _Saldo.Haben11 + _Saldo.Haben12), 2);

                    // Example: debits 1000.00 and credits 400.00 give a yearly movement of 600.00.
                    // With an opening balance of -100.00 the closing balance is 500.00. Each sum
                    // is rounded to two places to remove floating-point residue.
                    _Saldo.JahrBewegung = Math.Round((_Saldo.JvkzSoll - _Saldo.JvkZHaben), 2);

                    _Saldo.EndSaldo = Math.Round((_Saldo.EbSaldo + _Saldo.JahrBewegung), 2);

                    // The description comes only from Dict_Beschriftungen. If the master-data
                    // readers did not run or did not store this number, BEZEICHNUNG stays unset.
                    if (Dict_Beschriftungen.ContainsKey(_Saldo.KONTO)) _Saldo.BEZEICHNUNG = Dict_Beschriftungen[_Saldo.KONTO];

                    #region Export
                    //1 – Sachkontensaldenliste
                    //2 – Debitorensaldenliste
                    //3 – Kreditorensaldenliste
                    //8000 – Sachkonten 
                    //10000 – Debitoren
                    //70000 – Kreditoren

                    if (Convert.ToInt64(_Saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren) // Für Sachkonten
                    {
                        // Every number below the debtor lower bound counts as a ledger account,
                        // including numbers above Neu_Skr_Bis_Sachkonten that are still below the
                        // debtor range.
                        _Saldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(_Saldo);

                        // Saldovortrag
                        if (_Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            // Opening postings are built here only in mode 0. In mode 1,
                            // Buchungen_Saldenliste has already made them from the same file.
                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = 0;
                            // watch is the row number, which keeps the sort key and receipt number
                            // unique per balance row.
                            _Buchung.SortNumber = "Saldovortrag " + watch;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            // WjMonat takes the calendar month of the start date, for example 7
                            // for a fiscal year that starts on the first of July.
                            _Buchung.WjMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month;
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.AltKonto = _Saldo.AltKonto;

                            double _null;
                            if (double.TryParse(_Buchung.AltKonto, out _null))
                            {
                                _Buchung.AltKonto = _null.ToString();
                            }

                            bool sKonto = false;
                            if (Double.TryParse(_Buchung.AltKonto, out _null))
                            {
                                sKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_Buchung.AltKonto).ToString());
                            }
                            else
                            {
                                sKonto = kontenrahmen_Alt.SkipKonto_Check(_Buchung.AltKonto);
                            }

                            // A skipped account exits here after the balance has already been
                            // added to the list. Only the posting is left out.
                            if (sKonto)
                                continue;

                            _Buchung.KONTO = _Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();

                            // Ermitteln_Konto is used only for its validation. Its result is
                            // overwritten with the balance's already converted account number.
                            if (_Buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_Buchung); continue; }
                            _Buchung.KONTO = _Saldo.KONTO;

                            // The signed opening balance: negative for credit and positive for
                            // debit.
                            _Buchung.BETRAG = _Saldo.EbSaldo;
                            // Unreachable, since the enclosing condition requires EbSaldo to be
                            // non-zero.
                            if (_Buchung.BETRAG == 0) continue;
                            _Buchung.BetragSaldovortrag = _Buchung.BETRAG;

                            _Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                            // The receipt number repeats the sort key. For example, the fifth
                            // balance row gives "Saldovortrag 5".
                            _Buchung.BELEGNR = "Saldovortrag " + watch;

                            // Ledger opening postings go against the ledger carryforward account
                            // with key "7", as journal carryforwards do in Buchungen.
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            _Buchung.BUCHUNGSSL = "7";
                            _Buchung.BUCHUNGSTEXT = "Saldovortrag";
                            _Buchung.TypKonto = "S";

                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }

                    }
                    else if (Convert.ToInt64(_Saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(_Saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) // Für Debitoren
                    {
                        // The debtor range is open at both ends: strictly above the ledger upper
                        // bound and strictly below the creditor lower bound.
                        _Saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(_Saldo);

                        // Saldovortrag
                        if (_Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = 0;
                            _Buchung.SortNumber = "Saldovortrag " + watch;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            _Buchung.WjMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month;
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            // Debtor and creditor postings skip the skip-list and validation steps
                            // that ledger postings go through.
                            _Buchung.AltKonto = Convert.ToInt64(_Saldo.AltKonto).ToString();
                            // KONTO is the balance's converted number, taken over without further
                            // checks.
                            _Buchung.KONTO = _Saldo.KONTO;

                            _Buchung.BETRAG = _Saldo.EbSaldo;
                            if (_Buchung.BETRAG == 0) continue;
                            _Buchung.BetragSaldovortrag = _Buchung.BETRAG;

                            _Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                            _Buchung.BELEGNR = "Saldovortrag " + watch;

                            // The counter account is the debtor carryforward account, with key "7"
                            // as for ledger openings.
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            _Buchung.BUCHUNGSSL = "7";
                            _Buchung.BUCHUNGSTEXT = "Saldovortrag";
                            _Buchung.TypKonto = "D";

                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }

                    }
                    else // Für Kreditoren
                    {
                        // Reached for every number at or above the debtor lower bound that the
                        // debtor test rejects, for example any number at or above
                        // Neu_Skr_Von_Kreditoren.
                        _Saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(_Saldo);

                        // Saldovortrag
                        if (_Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            _Buchung.BUCHUNGSKREIS = 0;
                            _Buchung.SortNumber = "Saldovortrag " + watch;
                            _Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            _Buchung.WjMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month;
                            _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            _Buchung.AltKonto = Convert.ToInt64(_Saldo.AltKonto).ToString();
                            _Buchung.KONTO = _Saldo.KONTO;

                            _Buchung.BETRAG = _Saldo.EbSaldo;
                            if (_Buchung.BETRAG == 0) continue;
                            _Buchung.BetragSaldovortrag = _Buchung.BETRAG;

                            _Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                            _Buchung.BELEGNR = "Saldovortrag " + watch;

                            // The counter account is the creditor carryforward account.
                            _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            _Buchung.BUCHUNGSSL = "7";
                            _Buchung.BUCHUNGSTEXT = "Saldovortrag";
                            _Buchung.TypKonto = "K";

                            thirdPartyProvidersImport.ListeBuchung.Add(_Buchung);
                        }
                    }

                    #endregion Export
                }

                catch (Exception ex)
                {
                    // A throw after the Add call leaves the balance in its list without its
                    // opening posting.
                    if (_Saldo.ErrorResult(ex, watch).ToString() == "OK") continue;
                    else return;
                }
            }
            allTheLinesSplit.Clear();

            //Sortieren
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Every listed KONTO already went through Convert.ToInt64 in the classification before
            // it was added, so these sort keys parse.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }
    }
}
