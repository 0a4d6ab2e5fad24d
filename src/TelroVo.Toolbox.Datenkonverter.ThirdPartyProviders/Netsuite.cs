/*
 * Adapts tab-separated accounting exports to the converter's IThirdPartyProvider interface. It
 * decides from file names whether a folder holds such an export, builds the client master record
 * for one fiscal year, and reads account masters, postings and balance lists into a shared import
 * object. MandantenstammAusWirtschaftsjahr runs first and fills a Mandantenstamm from the company
 * file, the accounts list and the customer and supplier master files. DatenEinlesen later picks
 * one file per kind from the import folder and calls the private readers in a fixed order. Every
 * reader skips the header row, strips double quotes, maps old account numbers through the old
 * Kontenrahmen and appends to lists on ThirdPartyProvidersImport, while rejected accounts go to
 * static hint lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Answers most IThirdPartyProvider questions with constants. The only settable state is
    /// Automatically, Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding. The readers
    /// take everything else they need from their Faktoren and Kontenrahmen arguments.
    /// </summary>
    class Netsuite : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed processing mode. It matches the readers below, which book every posting and
        /// balance against the single account Neu_Skr_VerrechnungsKonto instead of a real counter
        /// account.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "Verrechnungskonto";
            }
        }

        public bool Automatically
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
        /// Controlling and tax-key management are reported as unsupported, so no reader here fills
        /// cost-centre or tax-key fields.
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
        /// Each chk_*_Enabled / chk_*_Checked pair below is constant. Master data, postings and
        /// balance lists are offered and preselected, while asset accounting and open-item lists
        /// are neither enabled nor checked.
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
        /// The client option is reported as checked but not enabled, so the client record is always
        /// part of the run and cannot be deselected through this flag.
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
        /// Open-item lists are off; DatenEinlesen has no reader for them either.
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

        /// <summary>
        /// The balance-list flags are on because DatenEinlesen reads the balance list in every mode
        /// and shows an error box when it is missing.
        /// </summary>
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
        /// The only UI flag with a setter; it starts out true and nothing in this class changes it.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        } = true;

        /// <summary>
        /// Further fixed capabilities: document processing is reported off, free fields are
        /// reported on, and standard account skipping is reported on.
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
                return true;
            }
        }

        public bool skipKonten_Standard
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Every file read in this class, through File.ReadAllLines or Faktoren.PrepareData, uses
        /// this encoding. It is UTF-8 unless a caller sets another one before
        /// MandantenstammAusWirtschaftsjahr or DatenEinlesen runs.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Prefix handling is switched off completely: no replacing, no prepending, both options
        /// disabled, and both prefix values are 0.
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
        /// No ToString override is shown in this class, so this returns the full type name.
        /// Split('.').Last() on that name, as used below, yields "Netsuite" for the Provider field
        /// and the year-count error.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }

        /// <summary>
        /// Recognises an export by file names alone. The result is true only when at least one
        /// given path has a name containing "company" and at least one contains "genledger",
        /// compared in lower case. For example, "Company_Data.txt" plus "GenLedger.txt" returns
        /// true, and a folder with only the company file returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var filename_Netsuite = "company";
            var search_filepath_Netsuite = "genledger";
            bool _search_Netsuite_Filename = false;
            bool _search_Netsuite_Filepath = false;

            foreach (var path in FremdanbieterInfos)
            {
                var fileInfo = new System.IO.FileInfo(path);
                // Both tests run on every file, so a single file whose name holds both words
                // satisfies both flags. Paths are only parsed by FileInfo and never opened here.
                if (fileInfo.Name.ToLower().Contains(filename_Netsuite)) { _search_Netsuite_Filename = true; }
                if (fileInfo.Name.ToLower().Contains(search_filepath_Netsuite)) { _search_Netsuite_Filepath = true; }
            }
            return (_search_Netsuite_Filename && _search_Netsuite_Filepath);
        }

        /// <summary>
        /// The one provider name this class serves. SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>()
            {
                "Netsuite",
            };
        }

        /// <summary>
        /// Returns true only when ProviderName equals an entry of EmbeddedProvider exactly. The
        /// comparison is ordinal and case-sensitive, so "netsuite" gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool set = false;

            var embeddedPtovider = EmbeddedProvider();

            foreach (var provider in embeddedPtovider)
            {
                if (provider == ProviderName) { set = true; break; }
            }

            return set;
        }

        /// <summary>
        /// Builds a single Mandantenstamm for the fiscal-year folder PathZeitraum and returns it in
        /// a one-element list. On the early failure paths the record comes back with Result false
        /// and an empty Mandantennummer. The faktoren argument is not read here.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            Analyse _Analyse = new Analyse();
            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();
            System.IO.FileInfo _fileInfo; string _filename;
            List<string> _mandant_txt_Sach = new List<string>();
            List<string> _mandant_Files = new List<string>();
            // Account-number lengths collected from the customer and supplier master files. They
            // are handed to Personen_Laengen near the end of this method.
            List<int> _Laengen_LangesteAnsteUKKonto = new List<int>();
            List<int> _Laengen_Personen_Kreditoren = new List<int>();
            List<int> _Laengen_Personen_Debitoren = new List<int>();

            Mandantenstamm _Mandantenstamm = new Mandantenstamm();

            // Manual recognition lets FremdanbieterCheckManuell set Result on the record.
            // Automatic recognition simply assumes the folder fits and sets Result to true.
            if (ErkennungArt == "manuell")
            {
                _Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, _Mandantenstamm);
            }
            else
            {
                _Mandantenstamm.Result = true;
            }

            // A failed check with an "OK" answer from ErrorResult returns at once with an empty
            // client number. Any other answer skips the whole reading block below and falls
            // through to the common tail, which still returns the record with whatever it holds.
            if (_Mandantenstamm.Result == false)
            {
                if (_Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    _Mandantenstamm.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(_Mandantenstamm);
                    return ListeMandantenstamm;
                }
            }
            else
            {

                List<string> _Anzahl_JahreImportFile = new List<string>();
                // Finding more than one index.xml below the folder counts as several fiscal years
                // in one import. Error_AnzahlJahre_Result reports the count, and the record is
                // returned with Result false.
                _Anzahl_JahreImportFile = System.IO.Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (_Anzahl_JahreImportFile.Count > 1)
                {
                    _Mandantenstamm.Error_AnzahlJahre_Result(_Anzahl_JahreImportFile.Count, NameDerKlasse.Split('.').Last());
                    _Anzahl_JahreImportFile.Clear();
                    _Mandantenstamm.Mandantennummer = string.Empty;
                    _Mandantenstamm.Result = false;
                    ListeMandantenstamm.Add(_Mandantenstamm);
                    return ListeMandantenstamm;
                }

                try
                {
                    // Every company*.txt below the folder is read. Each data row overwrites the
                    // same fields, so the last row of the last file found decides the values.
                    foreach (var path in System.IO.Directory.EnumerateFiles(PathZeitraum, "company*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        _fileInfo = new System.IO.FileInfo(path);
                        _filename = _fileInfo.Name.ToLower();

                        string _txtPath_Mandant = _fileInfo.FullName;


                        try
                        {
                            _mandant_txt_Sach = System.IO.File.ReadAllLines(_txtPath_Mandant, encoding).ToList();

                            // Row 0 is the header. Column 0 is not used, and columns 1 to 10 must
                            // exist; a shorter row throws, the message is shown in a box, and the
                            // loop moves on to the next file.
                            for (int i = 1; i < _mandant_txt_Sach.Count; i++)
                            {
                                var tmpSplit = _mandant_txt_Sach[i].Split('\t');
                                _Mandantenstamm.UstID = tmpSplit[1].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.Kurzbezeichnung = tmpSplit[2].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.Name1 = _Mandantenstamm.Kurzbezeichnung;
                                _Mandantenstamm.Strasse = tmpSplit[3].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.Plz = tmpSplit[4].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.Ort = tmpSplit[5].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.EuLand = tmpSplit[6].Replace("\"", "").TrimEnd();
                                // The fiscal-year label loses its quotes and its "FY " prefix,
                                // leaving the bare year text that all dates below are built from.
                                _Mandantenstamm.Jahr = tmpSplit[7].Replace("\"", "").Replace("FY ", "").TrimEnd();
                                _Mandantenstamm.Hauswaehrung = tmpSplit[8].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.Telefon1 = tmpSplit[9].Replace("\"", "").TrimEnd();
                                _Mandantenstamm.Fax = tmpSplit[10].Replace("\"", "").TrimEnd();

                                // The fiscal year is always taken as a calendar year. It begins on
                                // 01.01. and ends on 31.12. of Jahr, and each date is assembled as
                                // a dd.MM.yyyy string from its separate day, month and year parts.
                                _Mandantenstamm.WjBeginnTag = "01";
                                _Mandantenstamm.WjBeginnMonat = "01";
                                _Mandantenstamm.WjBeginnJahr = _Mandantenstamm.Jahr;
                                _Mandantenstamm.WjBeginn = _Mandantenstamm.WjBeginnTag + "." + _Mandantenstamm.WjBeginnMonat + "." + _Mandantenstamm.WjBeginnJahr;
                                _Mandantenstamm.WjEndeTag = "31";
                                _Mandantenstamm.WjEndeMonat = "12";
                                _Mandantenstamm.WjEndeJahr = _Mandantenstamm.Jahr;
                                _Mandantenstamm.WjEnde = _Mandantenstamm.WjEndeTag + "." + _Mandantenstamm.WjEndeMonat + "." + _Mandantenstamm.WjEndeJahr;

                                // PathOriginalFibu is the folder of the company file, and Provider
                                // becomes the short class name.
                                _Mandantenstamm.PathOriginalFibu = _fileInfo.DirectoryName;
                                _Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                    }
                }
                catch (Exception ex)
                {
                    // An exception while enumerating the folder ends the search for company files
                    // and is only shown to the user. The method still goes on to the accounts
                    // list.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    List<string> _skr_Files = new List<string>();
                    List<string> _mandant_txt_Mandant = new List<string>();

                    string _pathMandant = string.Empty;
                    string _pathThema = string.Empty;
                    string _pathAufbereitet = string.Empty;
                    string _pathOrginalOZ = string.Empty;
                    string _gegenkontoBankkonto = string.Empty;
                    string _gegenkontoEDV = string.Empty;
                    string _gegenkontoLohn = string.Empty;

                    // Only the first accountslist file found is used. It supplies the cash and EDV
                    // counter accounts for SkrParameter, while the payroll counter account and all
                    // four paths stay empty.
                    _skr_Files = System.IO.Directory.EnumerateFiles(PathZeitraum, "accountslist*.*".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (_skr_Files.Count > 0)
                    {
                        _mandant_txt_Mandant = System.IO.File.ReadAllLines(_skr_Files[0], encoding).ToList();

                        for (int i = 1; i < _mandant_txt_Mandant.Count; i++)
                        {
                            // Column 1 holds the account name. The first row whose lower-cased
                            // name starts with "kasse" wins, and the loop stops there.
                            if (_mandant_txt_Mandant[i].Split('\t').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                // Quotes and every capital S are removed, then the value is
                                // normalised through Int64, so "S01000" becomes "01000" and then
                                // "1000". A value that is still not an integer throws; the catch
                                // below reports it, and SkrParameter is then not called.
                                _gegenkontoBankkonto = _mandant_txt_Mandant[i].Split('\t').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                _gegenkontoBankkonto = Convert.ToString(Convert.ToInt64(_gegenkontoBankkonto));
                                break;
                            }
                        }

                        // Same search for the first account whose name starts with "edv", which
                        // becomes the EDV counter account.
                        for (int i = 1; i < _mandant_txt_Mandant.Count; i++)
                        {
                            if (_mandant_txt_Mandant[i].Split('\t').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                _gegenkontoEDV = _mandant_txt_Mandant[i].Split('\t').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                _gegenkontoEDV = Convert.ToString(Convert.ToInt64(_gegenkontoEDV));
                                break;
                            }
                        }

                        // Reached only when an accountslist file exists and both searches
                        // completed without throwing; an account that was not found is passed as
                        // an empty string.
                        _Mandantenstamm.SkrParameter(_Mandantenstamm, _pathMandant, _pathThema, _pathAufbereitet, _gegenkontoBankkonto, _gegenkontoEDV, _gegenkontoLohn, _pathOrginalOZ);
                    }

                    _skr_Files.Clear();
                    _mandant_txt_Mandant.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    // The first receivable master file supplies customer account lengths from its
                    // column 0. A failure here is swallowed, leaving the lists as they are.
                    _mandant_Files = System.IO.Directory.EnumerateFiles(PathZeitraum, "receivable_master_data*.*".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (_mandant_Files.Count > 0)
                    {
                        _mandant_txt_Sach = System.IO.File.ReadAllLines(_mandant_Files[0], encoding).ToList();
                        _Laengen_Personen_Debitoren = new List<int>();

                        for (int i = 1; i < _mandant_txt_Sach.Count; i++)
                        {
                            // Normalising through double drops leading zeros, so "000123" is
                            // measured as length 3, the length of the numeric value rather than of
                            // the raw text.
                            var konto = _mandant_txt_Sach[i].Split('\t').ElementAt(0).Replace("\"", string.Empty);

                            double Zahl;
                            if (double.TryParse(konto, out Zahl)) { konto = Zahl.ToString(); }

                            _Laengen_Personen_Debitoren.Add(konto.Length);
                            // Receivable lengths go into both the Debitoren list and the list for
                            // the longest account. Payable lengths below do not reach the latter
                            // list.
                            _Laengen_LangesteAnsteUKKonto.Add(konto.Length);
                        }
                    }

                }
                catch (Exception)
                {

                }

                try
                {
                    // The first payable master file is read the same way. Its lengths go into the
                    // Kreditoren list and also into the Debitoren list, so after this block the
                    // Debitoren list holds customer and supplier lengths alike.
                    _mandant_Files = System.IO.Directory.EnumerateFiles(PathZeitraum, "payable_master_data*.*".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (_mandant_Files.Count > 0)
                    {
                        _mandant_txt_Sach = new List<string>();
                        _mandant_txt_Sach = System.IO.File.ReadAllLines(_mandant_Files[0], encoding).ToList();

                        for (int i = 1; i < _mandant_txt_Sach.Count; i++)
                        {
                            var konto = _mandant_txt_Sach[i].Split('\t').ElementAt(0).Replace("\"", string.Empty);

                            double Zahl;
                            if (double.TryParse(konto, out Zahl)) { konto = Zahl.ToString(); }

                            _Laengen_Personen_Debitoren.Add(konto.Length);
                            _Laengen_Personen_Kreditoren.Add(konto.Length);
                        }
                    }
                }
                catch (Exception)
                {

                }

                // Personen_Laengen receives all three length lists. Result is checked again
                // afterwards; if it is false, the record is returned with an empty client number.
                _Mandantenstamm.Personen_Laengen(_Mandantenstamm, _Laengen_LangesteAnsteUKKonto, _Laengen_Personen_Kreditoren, _Laengen_Personen_Debitoren);
                if (_Mandantenstamm.Result == false)
                {
                    _Mandantenstamm.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(_Mandantenstamm);
                    return ListeMandantenstamm;
                }
                else
                {
                    if (string.IsNullOrEmpty(_Mandantenstamm.LaengePersonenkonten) == false)
                    {
                        _Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }
                }
            }
            // Common tail, also reached when the manual check failed without an "OK" answer. The
            // working lists are cleared, and every length that is set is marked as "ermittelt".
            _mandant_Files.Clear();
            _mandant_txt_Sach.Clear();
            _Laengen_Personen_Debitoren.Clear();
            if (string.IsNullOrEmpty(_Mandantenstamm.LaengeSachkonten) == false)
            {
                _Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (string.IsNullOrEmpty(_Mandantenstamm.LaengePersonenkonten) == false)
            {
                _Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }

            // If a dtb_mandant2.csv exists anywhere below the folder, it is passed to
            // MandantenstammGespeichert as the last step before the record is returned, after all
            // detection above.
            List<string> check_MandantenstammFile = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (check_MandantenstammFile.Count > 0)
            {
                _Mandantenstamm.MandantenstammGespeichert(_Mandantenstamm, check_MandantenstammFile);
            }

            ListeMandantenstamm.Add(_Mandantenstamm);

            return ListeMandantenstamm;

        }

        /// <summary>
        /// Reads one fiscal year from faktoren.Path_Import into thirdPartyProvidersImport. Only
        /// *.txt files are considered, and a category takes a path only when its checkbox in
        /// faktoren is set. If several files match a category, the last one enumerated wins.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            System.IO.FileInfo _fileInfo;

            string _Stamm_Sachkonten = string.Empty;
            string _Stamm_Debitoren = string.Empty;
            string _Stamm_Kreditoren = string.Empty;
            string _Buchungen_Sachkonten = string.Empty;
            string _Buchungen_Debitoren = string.Empty;
            string _Buchungen_Kreditoren = string.Empty;
            string _Saldenliste = string.Empty;

            foreach (var path in System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                _fileInfo = new System.IO.FileInfo(path);
                // The name is lower-cased, so the Contains tests below ignore case:
                // "GenLedger.txt" matches "genledger".
                string _filenameToLower = _fileInfo.Name.ToLower();

                // The else-if chain assigns each file to at most one category. The master-data
                // names are tested before the shorter "receivables" and "payables" patterns.
                if (_filenameToLower.Contains("receivable_master_data"))
                {
                    if (faktoren.Chk_Debitoren == true)
                    {
                        _Stamm_Debitoren = _fileInfo.FullName;
                    }
                }
                else if (_filenameToLower.Contains("payable_master_data"))
                {
                    if (faktoren.Chk_Kreditoren == true)
                    {
                        _Stamm_Kreditoren = _fileInfo.FullName;
                    }
                }
                else if (_filenameToLower.Contains("accountslist"))
                {
                    if (faktoren.Chk_Sachkonten == true)
                    {
                        _Stamm_Sachkonten = _fileInfo.FullName;
                    }
                }
                else if (_filenameToLower.Contains("genledger"))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        _Buchungen_Sachkonten = _fileInfo.FullName;
                    }
                }
                else if (_filenameToLower.Contains("receivables"))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        _Buchungen_Debitoren = _fileInfo.FullName;
                    }
                }
                else if (_filenameToLower.Contains("payables"))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        _Buchungen_Kreditoren = _fileInfo.FullName;
                    }
                }
                else if (_filenameToLower.Contains("account_balances"))
                {
                    if (faktoren.Chk_Saldenlisten == true)
                    {
                        _Saldenliste = _fileInfo.FullName;
                    }
                }

            }

            // Masters are read before postings, in the order Sachkonten, Debitoren, Kreditoren.
            // Each reader sorts its list when it finishes normally.
            if (string.IsNullOrEmpty(_Stamm_Sachkonten) == false)
            {
                Sachkonten(_Stamm_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (string.IsNullOrEmpty(_Stamm_Debitoren) == false)
            {
                Debitoren(_Stamm_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (string.IsNullOrEmpty(_Stamm_Kreditoren) == false)
            {
                Kreditoren(_Stamm_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Aufbereitung_Buchungssatz selects the posting source. With 0 the three ledger files
            // are read, with 1 monthly postings are built from the balance list, and any other
            // value produces no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (string.IsNullOrEmpty(_Buchungen_Sachkonten) == false)
                {
                    BuchungenSachkonten(_Buchungen_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }

                if (string.IsNullOrEmpty(_Buchungen_Debitoren) == false)
                {
                    BuchungenDebitoren(_Buchungen_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }

                if (string.IsNullOrEmpty(_Buchungen_Kreditoren) == false)
                {
                    BuchungenKreditoren(_Buchungen_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (string.IsNullOrEmpty(_Saldenliste) == false)
                {
                    Buchungen_Saldenliste(_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // The balance list is read in every mode. When no balance file was chosen, an error
            // box is shown and the data read so far is kept.
            if (string.IsNullOrEmpty(_Saldenliste) == false)
            {
                Saldenliste(_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Turns each customer master row into a Personenkonto of type "D" in ListeStammDebitoren.
        /// Before the row is stored, its account number is mapped, padded, scaled and
        /// range-checked.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each line on tabs and returns the rows as field arrays. The first
            // row is the header and is skipped.
            var DebiResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in DebiResult.Skip(1))
            {
                // lineR_Nr counts data rows from 1 and is the row number passed to ErrorResult.
                lineR_Nr += 1;

                Personenkonto Debitorenkonto = new Personenkonto();

                try
                {
                    Debitorenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Debitorenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The old account number is in column 0. Normalising through double removes
                    // leading zeros, so "0010001" is looked up as "10001".
                    Debitorenkonto.AltKonto = lineR[0].Replace("\"", "");
                    double Zahl;
                    if (double.TryParse(Debitorenkonto.AltKonto, out Zahl)) { Debitorenkonto.AltKonto = Zahl.ToString(); }

                    // The old chart maps the number into the new chart. A result that does not
                    // parse as a number means no usable mapping.
                    Debitorenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitorenkonto.AltKonto, faktoren.KrWechselAktiv);

                    double Zahl2;
                    // Without an active chart change, the unmapped account is marked Abgelehnt and
                    // added to the static hint list. With a chart change, it is dropped silently.
                    // In both cases the row is not imported.
                    if (double.TryParse(Debitorenkonto.KONTO, out Zahl2) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            Debitorenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitorenkonto);
                            continue;
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                    }

                    // Short numbers are padded on the right with at most two zeros. With a
                    // required length of 7, "12345" becomes "1234500" and "123456" becomes
                    // "1234560"; a gap of three or more digits is left as it is.
                    if (Convert.ToInt64(Debitorenkonto.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if ((faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(Debitorenkonto.KONTO.Length)) == 2)
                        {
                            Debitorenkonto.KONTO = Debitorenkonto.KONTO + "00";
                        }
                        else if ((faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(Debitorenkonto.KONTO.Length)) == 1)
                        {
                            Debitorenkonto.KONTO = Debitorenkonto.KONTO + "0";
                        }
                    }

                    // A multiplier above 1 scales the padded number, so 12345 with multiplier 10
                    // becomes 123450. A multiplier of 0 or 1 leaves it unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        Debitorenkonto.KONTO = Convert.ToString(Convert.ToInt64(Debitorenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The final number must lie within Neu_Skr_Von_Debitoren to
                    // Neu_Skr_Bis_Debitoren, bounds included. If it does not, Error_Multiplizieren
                    // asks the user. OK lists the account as a hint and continues; any other
                    // answer abandons the rest of the file, including the final sort.
                    if (Convert.ToInt64(Debitorenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Debitorenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (Debitorenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitorenkonto);
                            continue;
                        }
                        return;
                    }

                    // Column 2 feeds both the short and the full name, column 3 the second name
                    // line, 4 the postcode, 5 the town, 6 the country, 7 the VAT id and 8 the tax
                    // number. Column 1 is not used, and a row with fewer than 9 fields throws.
                    Debitorenkonto.KURZBEZ = lineR[2].Replace("\"", "");
                    Debitorenkonto.BEZEICHNUNG = lineR[2].Replace("\"", "");
                    Debitorenkonto.BEZEICHNUNG2 = lineR[3].Replace("\"", "");
                    Debitorenkonto.PLZ = lineR[4].Replace("\"", "");
                    Debitorenkonto.ORT = lineR[5].Replace("\"", "");
                    Debitorenkonto.Landname = lineR[6].Replace("\"", "");
                    Debitorenkonto.USTID = lineR[7].Replace("\"", "");
                    Debitorenkonto.STEUERNUMMER = lineR[8].Replace("\"", "");


                    Debitorenkonto.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitorenkonto);
                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception with the row number. "OK" skips this row;
                    // any other answer stops reading the file, so the list stays unsorted.
                    if (Debitorenkonto.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            DebiResult.Clear();

            // Only accounts that passed the Int64 range check reach the list, so this sort is
            // numeric: 9000 comes before 10000, unlike a text sort.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Mirrors Debitoren for supplier rows, with the same columns and steps. The range check
        /// uses the Kreditoren bounds, and the record type is "K".
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var KrediResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in KrediResult.Skip(1))
            {
                lineR_Nr += 1;

                Personenkonto kreditorenkonto = new Personenkonto();

                try
                {
                    kreditorenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    kreditorenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    kreditorenkonto.AltKonto = lineR[0].Replace("\"", "");
                    double Zahl;
                    if (double.TryParse(kreditorenkonto.AltKonto, out Zahl)) { kreditorenkonto.AltKonto = Zahl.ToString(); }

                    kreditorenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(kreditorenkonto.AltKonto, faktoren.KrWechselAktiv);

                    double Zahl2;
                    // Same rejection rule as for customers. Rejected suppliers share the static
                    // hint list with rejected customers.
                    if (double.TryParse(kreditorenkonto.KONTO, out Zahl2) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            kreditorenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditorenkonto);
                            continue;
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                    }

                    // Same padding of up to two trailing zeros to reach
                    // Neu_Skr_Laenge_Personenkonten.
                    if (Convert.ToInt64(kreditorenkonto.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if ((faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(kreditorenkonto.KONTO.Length)) == 2)
                        {
                            kreditorenkonto.KONTO = kreditorenkonto.KONTO + "00";
                        }
                        else if ((faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(kreditorenkonto.KONTO.Length)) == 1)
                        {
                            kreditorenkonto.KONTO = kreditorenkonto.KONTO + "0";
                        }
                    }

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        kreditorenkonto.KONTO = Convert.ToString(Convert.ToInt64(kreditorenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Suppliers must fall within Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren.
                    // The dialog answer decides between listing the account as a hint and
                    // abandoning the file.
                    if (Convert.ToInt64(kreditorenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(kreditorenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (kreditorenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditorenkonto);
                            continue;
                        }
                        return;
                    }

                    kreditorenkonto.KURZBEZ = lineR[2].Replace("\"", "");
                    kreditorenkonto.BEZEICHNUNG = lineR[2].Replace("\"", "");
                    kreditorenkonto.BEZEICHNUNG2 = lineR[3].Replace("\"", "");
                    kreditorenkonto.PLZ = lineR[4].Replace("\"", "");
                    kreditorenkonto.ORT = lineR[5].Replace("\"", "");
                    kreditorenkonto.Landname = lineR[6].Replace("\"", "");
                    kreditorenkonto.USTID = lineR[7].Replace("\"", "");
                    kreditorenkonto.STEUERNUMMER = lineR[8].Replace("\"", "");


                    kreditorenkonto.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(kreditorenkonto);
                }
                catch (Exception ex)
                {
                    if (kreditorenkonto.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            KrediResult.Clear();

            // Numeric sort of the supplier list, as for customers.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the accounts list into ListeStammSachkonten. A mapped number of the form main.sub
        /// is split into a Sachkonto and an Unterkonto record.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var SachResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            var lineR_Nr = 0;

            foreach (var lineR in SachResult.Skip(1))
            {
                lineR_Nr += 1;

                Sachkonto sachkonto = new Sachkonto();
                // A fresh Unterkonto is created for every row. It reaches ListeStammUnterkonten
                // only when its SATZARTUKTO reads "UK" after the row has been processed.
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.AltKonto = lineR[0].Replace("\"", "");
                    double Zahl;
                    if (double.TryParse(sachkonto.AltKonto, out Zahl)) { sachkonto.AltKonto = Zahl.ToString(); }

                    // The general-ledger mapping uses Konverter_Konto_Sachkonten. A non-numeric
                    // result follows the same rejection rule as for person accounts, except that
                    // rejected accounts go to the Sachkonten hint list.
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double AltKonto_Zahl;
                    if (double.TryParse(sachkonto.KONTO, out AltKonto_Zahl) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            continue;
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                    }

                    sachkonto.KURZBEZ = lineR[1].Replace("\"", "");
                    // Accounts whose name in column 1 contains "NICHT VERWENDEN" are dropped. The
                    // test is case-sensitive and runs after the mapping, so such an account can
                    // still have landed in the hint list.
                    if (sachkonto.KURZBEZ.Contains("NICHT VERWENDEN"))
                    {
                        continue;
                    }

                    sachkonto.BEZEICHNUNG = lineR[1].Replace("\"", "");
                    // A mapped number such as "1200.01" is split. 1200 stays on the Sachkonto, and
                    // "01" goes with the name and the client number to
                    // UnterkontoSachkontoErmitteln. The Sachkonto's own names are then blanked.
                    // The client number must convert to Int64.
                    var TilRest = sachkonto.KONTO.Split('.');
                    if (TilRest.Length > 1)
                    {
                        sachkonto.KONTO = TilRest[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, TilRest[1], sachkonto.BEZEICHNUNG, TilRest[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    double SachTest;
                    // Sachkonto_Nummern_Erweitern widens the number using faktoren, but only when
                    // KONTO is numeric.
                    if (double.TryParse(sachkonto.KONTO, out SachTest))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    // Accounts above Neu_Skr_Bis_Sachkonten are dropped without a hint. A KONTO
                    // that is still not an integer throws here and goes to ErrorResult.
                    if (Convert.ToInt64(sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        continue;
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                    // The sub-account is stored only after its main account has passed every check
                    // above.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (sachkonto.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            SachResult.Clear();

            // Both lists are sorted numerically by KONTO, so every Unterkonto KONTO must parse as
            // Int64 as well.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each general-ledger row into one Buchung against the clearing account. Column 0
        /// holds the account, 3 the date, 4 the document number, 5 the text, 6 the debit and 7 the
        /// credit.
        /// </summary>
        private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var BuchungResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in BuchungResult.Skip(1))
            {
                lineR_Nr += 1;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    buchung.AltKonto = lineR[0].Replace("\"", "");
                    double Zahl;
                    // Leading zeros are removed first so that the skip check and the mapping see
                    // the same form of the number.
                    if (double.TryParse(buchung.AltKonto, out Zahl)) { buchung.AltKonto = Zahl.ToString(); }

                    // SkipKonto_Check decides whether the old account is excluded. Numeric values
                    // are passed in their Int64 text form and other values as they are; an
                    // excluded account drops the row without a hint.
                    bool _kontoCheck = false;
                    if (double.TryParse(buchung.AltKonto, out Zahl))
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (_kontoCheck) { continue; }

                    // Ermitteln_Konto_Eindeutig_Sachkonten maps the account and sets Abgelehnt
                    // when it cannot. Rejected postings go to the static posting hint list and are
                    // not imported.
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.BELEGDATUM = lineR[3].Replace("\"", "");
                    // The document date must parse as a date, otherwise the row goes to
                    // ErrorResult. BelegdatumsPruefung_mit_BuchungsdatumTag receives the parsed
                    // date before it is copied into the posting date.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                    // From the posting date come the fiscal-year month, through
                    // ErmittelnWirtschaftJahresMonat relative to Wj_Beginn, and the calendar month
                    // and year.
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = lineR[4].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = lineR[5].Replace("\"", "").Replace(";", "-");
                    // Empty amount fields count as 0. A non-empty field that is not a number
                    // throws and goes to ErrorResult.
                    if (string.IsNullOrEmpty(lineR[6].Replace("\"", ""))) { buchung.BetragSoll = 0; }
                    else { buchung.BetragSoll = Convert.ToDouble(lineR[6].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(lineR[7].Replace("\"", ""))) { buchung.BetragHaben = 0; }
                    else { buchung.BetragHaben = Convert.ToDouble(lineR[7].Replace("\"", "")); }
                    // The amount is debit minus credit, rounded to cents. Debit 250 with an empty
                    // credit gives 250, and an empty debit with credit 80.5 gives -80.5. A result
                    // of 0 drops the row.
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    // Every posting starts with the clearing account as counter account and
                    // posting key "4".
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    buchung.BUCHUNGSSL = "4";

                    // A posting whose account or counter account equals one of the three
                    // carry-forward accounts (Sv_Sach, Sv_Deb, Sv_Kred) gets key "7" and copies
                    // its amount into BetragSaldovortrag. Both numbers must fit Int32, otherwise
                    // the row goes to ErrorResult.
                    if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            BuchungResult.Clear();
        }

        /// <summary>
        /// Works like BuchungenSachkonten for receivable postings. The account is in column 3 and
        /// is mapped as a person account, and the date, document number, text, debit and credit are
        /// in columns 5 to 9.
        /// </summary>
        private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var BuchungResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in BuchungResult.Skip(1))
            {
                lineR_Nr += 1;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Rows with an empty account field in column 3 are skipped silently.
                    if (string.IsNullOrEmpty(lineR[3].Replace("\"", ""))) { continue; }
                    else { buchung.AltKonto = lineR[3].Replace("\"", ""); }
                    double Zahl;
                    if (double.TryParse(buchung.AltKonto, out Zahl)) { buchung.AltKonto = Zahl.ToString(); }

                    bool _kontoCheck = false;
                    if (double.TryParse(buchung.AltKonto, out Zahl))
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (_kontoCheck) { continue; }

                    // Person-account mapping through Ermitteln_Konto_Eindeutig_Personenkonten. An
                    // unmapped account is rejected as for general-ledger postings.
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.BELEGDATUM = lineR[5].Replace("\"", "");
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = lineR[6].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = lineR[7].Replace("\"", "").Replace(";", "-");
                    // Columns 8 and 9 hold debit and credit, and the amount is their difference
                    // rounded to cents. Zero amounts are dropped as above.
                    if (string.IsNullOrEmpty(lineR[8].Replace("\"", ""))) { buchung.BetragSoll = 0; }
                    else { buchung.BetragSoll = Convert.ToDouble(lineR[8].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(lineR[9].Replace("\"", ""))) { buchung.BetragHaben = 0; }
                    else { buchung.BetragHaben = Convert.ToDouble(lineR[9].Replace("\"", "")); }
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    buchung.BUCHUNGSSL = "4";

                    // Same carry-forward test as for general-ledger postings: key "7" plus
                    // BetragSaldovortrag when any of the three carry-forward accounts is involved.
                    if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            BuchungResult.Clear();
        }

        /// <summary>
        /// Same procedure and columns as BuchungenDebitoren, applied to the payables file. The
        /// results are appended to the same ListeBuchung.
        /// </summary>
        private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var BuchungResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in BuchungResult.Skip(1))
            {
                lineR_Nr += 1;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Rows without an account in column 3 are skipped silently.
                    if (string.IsNullOrEmpty(lineR[3].Replace("\"", ""))) { continue; }
                    else { buchung.AltKonto = lineR[3].Replace("\"", ""); }
                    double Zahl;
                    if (double.TryParse(buchung.AltKonto, out Zahl)) { buchung.AltKonto = Zahl.ToString(); }

                    bool _kontoCheck = false;
                    if (double.TryParse(buchung.AltKonto, out Zahl))
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (_kontoCheck) { continue; }

                    // Suppliers are mapped with the same person-account method as customers.
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.BELEGDATUM = lineR[5].Replace("\"", "");
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = lineR[6].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = lineR[7].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(lineR[8].Replace("\"", ""))) { buchung.BetragSoll = 0; }
                    else { buchung.BetragSoll = Convert.ToDouble(lineR[8].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(lineR[9].Replace("\"", ""))) { buchung.BetragHaben = 0; }
                    else { buchung.BetragHaben = Convert.ToDouble(lineR[9].Replace("\"", "")); }
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    buchung.BUCHUNGSSL = "4";

                    if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt32(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt32(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            BuchungResult.Clear();
        }

        /// <summary>
        /// Builds up to two postings per balance-list row, one from the debit column and one from
        /// the credit column. This is used instead of the ledger files when
        /// Aufbereitung_Buchungssatz is 1.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var DebiResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in DebiResult.Skip(1))
            {
                lineR_Nr += 1;

                Saldo salden = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();


                //BUCHUNGSKREIS
                int buchungskreis = 0;
                // The mapped account data is kept aside because buchung is replaced by a new
                // instance for each posting generated below.
                string tmpAltKonto = string.Empty;
                string tmpKonto = string.Empty;
                string tmpUKonto = string.Empty;

                try
                {
                    buchung.AltKonto = lineR[0].Replace("\"", string.Empty);
                    double Zahl;
                    if (double.TryParse(buchung.AltKonto, out Zahl)) { buchung.AltKonto = Zahl.ToString(); }

                    bool _kontoCheck = false;
                    if (double.TryParse(buchung.AltKonto, out Zahl))
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        _kontoCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (_kontoCheck) { continue; }

                    // Ermitteln_Konto maps the account and may set UKONTO_KONTO, which is carried
                    // into both generated postings.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    tmpAltKonto = buchung.AltKonto;
                    tmpKonto = buchung.KONTO;
                    tmpUKonto = buchung.UKONTO_KONTO;

                    // Rows whose new account is one of the carry-forward accounts produce no
                    // postings.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    // Column 2 holds the latest posting date. A row is kept only when its year is
                    // not below the begin year and not above the end year of faktoren, so for a
                    // fiscal year with begin and end in the same year Y only rows dated in Y
                    // remain.
                    salden.DatumGebuchtHoechst = lineR[2].Replace("\"", "");

                    var EndeYear = DateTime.Parse(faktoren.Wj_Ende).Year.ToString();
                    var BeginnYear = DateTime.Parse(faktoren.Wj_Beginn).Year.ToString();

                    if (Convert.ToInt64(DateTime.Parse(salden.DatumGebuchtHoechst).Year) < Convert.ToInt64(BeginnYear)) { continue; }
                    if (Convert.ToInt64(DateTime.Parse(salden.DatumGebuchtHoechst).Year) > Convert.ToInt64(EndeYear)) { continue; }

                    // A non-zero debit figure in column 5 becomes a positive posting against the
                    // clearing account.
                    salden.JvkzSoll = Convert.ToDouble(lineR[5].Replace("\"", ""));
                    if (salden.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = tmpAltKonto;
                        buchung.KONTO = tmpKonto;
                        buchung.UKONTO_KONTO = tmpUKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = salden.JvkzSoll;
                        // Saldo_LetzterMonat_WjMonat chooses the fiscal month from the new
                        // posting's WjMonat and faktoren. BuchungsMonat turns that month into the
                        // posting date, which is also used as the document date.
                        buchung.WjMonat = salden.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // The document number joins account and fiscal month, so account 1200 in
                        // month 12 gives "1200_12".
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // The credit figure in column 6 is negated, so a credit of 300 gives a posting
                    // of -300. Both columns must be numeric or the row goes to ErrorResult.
                    salden.JvkZHaben = Convert.ToDouble(lineR[6].Replace("\"", ""));
                    if (salden.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = tmpAltKonto;
                        buchung.KONTO = tmpKonto;
                        buchung.UKONTO_KONTO = tmpUKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = salden.JvkZHaben * -1;
                        buchung.WjMonat = salden.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // When an error occurs after the first posting has been generated, buchung
                    // already refers to that posting. ErrorResult gets the exception and the row
                    // number either way.
                    if (buchung.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            DebiResult.Clear();
        }

        /// <summary>
        /// Reads every balance-list row into a Saldo dated at the fiscal-year end with the clearing
        /// account as counterpart. Each Saldo is then filed as a general-ledger, customer or
        /// supplier balance.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var DebiResult = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var lineR_Nr = 0;
            foreach (var lineR in DebiResult.Skip(1))
            {
                lineR_Nr += 1;

                Saldo salden = new Saldo();

                try
                {
                    salden.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    salden.MANDANT = faktoren.Mandant_Nummer_Neu;
                    salden.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    salden.AltKonto = lineR[0].Replace("\"", "");
                    // AltKonto must be an integer, so "01200" becomes "1200". A decimal or text
                    // value throws and goes to ErrorResult.
                    salden.AltKonto = Convert.ToInt64(salden.AltKonto).ToString();

                    // The mapping here uses Konverter_Konto_Kontenplan, and any sub-account part
                    // after a point is discarded.
                    salden.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(salden.AltKonto, faktoren.KrWechselAktiv);
                    var tilRest = salden.KONTO.Split('.');
                    if (tilRest.Length > 1)
                    {
                        salden.KONTO = tilRest[0];
                    }

                    // NEU_KontoNummernErweiternKonto receives the new number as Int64 together
                    // with the old number. KONTO must be an integer at this point.
                    salden.NEU_KontoNummernErweiternKonto(Convert.ToInt64(salden.KONTO), salden.AltKonto, faktoren);

                    salden.BEZEICHNUNG = lineR[1].Replace("\"", "");
                    salden.DatumGebuchtHoechst = lineR[2].Replace("\"", "");

                    // Same year filter as in Buchungen_Saldenliste: the latest posting date must
                    // lie in a year from the begin year up to the end year.
                    var EndeYear = DateTime.Parse(faktoren.Wj_Ende).Year.ToString();
                    var BeginnYear = DateTime.Parse(faktoren.Wj_Beginn).Year.ToString();
                    if (Convert.ToInt64(DateTime.Parse(salden.DatumGebuchtHoechst).Year) < Convert.ToInt64(BeginnYear)) { continue; }
                    if (Convert.ToInt64(DateTime.Parse(salden.DatumGebuchtHoechst).Year) > Convert.ToInt64(EndeYear)) { continue; }

                    salden.JvkzSoll = Convert.ToDouble(lineR[5].Replace("\"", ""));
                    salden.JvkZHaben = Convert.ToDouble(lineR[6].Replace("\"", ""));
                    // SaldoLetzterMonat receives the same debit and credit figures from columns 5
                    // and 6. Columns 7 and 8 hold the year debit and credit totals.
                    salden.SaldoLetzterMonat(Convert.ToDouble(lineR[5].Replace("\"", "")), Convert.ToDouble(lineR[6].Replace("\"", "")), faktoren);

                    salden.SaldoJahrSoll = Convert.ToDouble(lineR[7].Replace("\"", ""));
                    salden.SaldoJahrHaben = Convert.ToDouble(lineR[8].Replace("\"", ""));

                    // The year movement is debit minus credit, rounded to cents, so 1000.5 minus
                    // 400.25 gives 600.25.
                    salden.JahrBewegung = Math.Round((salden.JvkzSoll - salden.JvkZHaben), 2);
                    salden.EndSaldo = Math.Round((salden.SaldoJahrSoll - salden.SaldoJahrHaben), 2);

                    // The type comes from the old number times Multiplikator_Sachkonten, not from
                    // the mapped KONTO. Below the first debitor number it is a Sachkonto; above
                    // the last Sachkonto and below the first creditor number it is a debitor;
                    // anything else is a creditor with lower-case type "k". With multiplier 10,
                    // first debitor 10000 and old account 840, the value 8400 is filed as a
                    // Sachkonto.
                    if (Convert.ToInt64(salden.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        salden.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(salden);
                    }
                    else if (Convert.ToInt64(salden.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(salden.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        salden.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(salden);
                    }
                    else
                    {
                        salden.TypKonto = "k";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(salden);
                    }
                }
                catch (Exception ex)
                {
                    if (salden.ErrorResult(ex, lineR_Nr).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            DebiResult.Clear();

        }
    }
}
