using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Import provider for one export of a third-party accounting system. It detects the export by
    /// its marker files, builds the client master record from the fiscal-year files, and fills the
    /// converter's import lists with accounts, customers, suppliers, opening balances and postings.
    /// All files are read as semicolon-separated text with a header row.
    /// </summary>
    public class Oracle : IThirdPartyProvider
    {

        #region Properties

        /// <summary>
        /// Every file this class reads uses this encoding, including the parameter, account,
        /// customer, supplier and posting files. Changing it affects all of them.
        /// </summary>
        public Encoding encoding { set; get; } = Encoding.UTF8;
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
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
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// Returns the full type name. Callers take the part after the last dot as the provider
        /// name, e.g. "Oracle".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }
        #endregion

        #region Fremdanbieter

        /// <summary>
        /// An export is accepted only if all three marker names occur among the given paths. The
        /// check lower-cases each file name and uses a substring test, so "x_parameter.csv" also
        /// counts. An empty list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var param = "parameter.csv";
            var clx = "clx_job";
            var indexXml = "index.xml";

            var result = false;
            var resultParam = false;
            var resultClx = false;
            var resultIndex = false;
            foreach (var path in FremdanbieterInfos) 
            {
                var fiPath = new FileInfo(path);

                if (fiPath.Name.ToLower().Contains(param)) { resultParam = true; }
                if (fiPath.Name.ToLower().Contains(clx)) { resultClx = true; }
                if (fiPath.Name.ToLower().Contains(indexXml)) { resultIndex = true; }
            }
            // Non-short-circuit AND of three flags. One missing marker file is enough to reject
            // the export.
            result = resultParam & resultClx & resultIndex;
            return result;
        }

        public List<string> EmbeddedProvider()
        {
            List<string> _ListeFremdprovider = new List<string>() { "Oracle" };
            return _ListeFremdprovider;
        }

        /// <summary>
        /// Returns true only when ProviderName exactly matches an entry of EmbeddedProvider(). The
        /// match is case-sensitive.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
                else
                { continue; }
            }
            return result;
        }

        /// <summary>
        /// Builds a single client master record for the given period folder. The returned list
        /// always holds exactly one entry. An empty Mandantennummer with Result false tells the
        /// caller the export was rejected.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            Analyse _analyse = new Analyse();
            List<Mandantenstamm> _ListeMandantenstamm = new List<Mandantenstamm>();
            FileInfo fi;
            string path;
            List<string> liste = new List<string>();
            List<string> list = new List<string>();
            List<string> _listZahlungskonditionen = new List<string>();
            List<int> _ListeMinimumLength = new List<int>();
            List<int> _ColumnLengthDebs = new List<int>();
            List<int> _ColumnLengthCrdt = new List<int>();
            Mandantenstamm _Mandantenstamm = new Mandantenstamm();

            // Only manual recognition runs the provider check. Automatic recognition assumes the
            // folder was already identified by CanConvert.
            if (ErkennungArt == "manuell")
            { _analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, _Mandantenstamm); }
            else
            { _Mandantenstamm.Result = true; }

            if (_Mandantenstamm.Result)
            {
                // *************BEGIN CHK CASE >2 FP Years****************
                List<string> _ListeIndexDateien = new List<string>();
                // Each fiscal year brings its own index.xml, and the search includes subfolders.
                // More than one hit means several years were exported together, and such an export
                // is rejected.
                _ListeIndexDateien = Directory.EnumerateFiles(@PathZeitraum, "*" + "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                if (_ListeIndexDateien.Count > 1)
                {
                    // Shows the too-many-years error. The dialog result is converted to text but
                    // not used, so the rejection happens regardless of the user's answer.
                    var _ErrorMudak = _Mandantenstamm.Error_AnzahlJahre_Result(_ListeIndexDateien.Count, NameDerKlasse.Split('.').Last()).ToString();
                    _ListeIndexDateien.Clear();
                    _Mandantenstamm.Mandantennummer = string.Empty;
                    _Mandantenstamm.Result = false;
                    _ListeMandantenstamm.Add(_Mandantenstamm);
                    return _ListeMandantenstamm;
                }
                // *************END CHK CASE >2 FP Years****************

                // *************BEGIN EVAL MANDANTENSTAMM***************
                try
                {
                    // Every parameter.csv below the folder is read. Each row after the header
                    // overwrites the same record, so the last row of the last file found wins.
                    foreach (var item in Directory.EnumerateFiles(@PathZeitraum, "*" + "Parameter.csv".ToLower(), SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(item);
                        var paramName = fi.Name.ToLower();
                        path = fi.FullName;
                        try
                        {
                            // A read or parse error in one file is shown as a hint, and the loop
                            // continues with the next file.
                            liste = File.ReadAllLines(@path, encoding).ToList();


                            for (int i = 1; i < liste.Count; i++)
                            {
                                var mandant = liste[i].Split(';');
                                // Columns 9, 10 and 11 hold the short name, fiscal-year start and
                                // fiscal-year end. A row with fewer than 12 columns throws, which
                                // ends processing of this file.
                                _Mandantenstamm.Kurzbezeichnung = mandant[9].Replace("\"", "").TrimEnd();

                                _Mandantenstamm.Name1 = _Mandantenstamm.Kurzbezeichnung;

                                // The month is taken from characters 6-7 and the year from
                                // characters 0-3 after quotes are removed. The value needs at
                                // least 8 characters, otherwise Substring throws.
                                _Mandantenstamm.WjBeginnMonat = mandant[10].Replace("\"", "").Substring(6, 2);
                                _Mandantenstamm.WjBeginnJahr = mandant[10].Replace("\"", "").Substring(0, 4);
                                // The fiscal year always starts on the 1st of the month. Only
                                // month and year come from the file.
                                _Mandantenstamm.WjBeginnTag = "01";
                                _Mandantenstamm.Jahr = _Mandantenstamm.WjBeginnJahr;
                                _Mandantenstamm.WjBeginn = _Mandantenstamm.WjBeginnTag + "." + _Mandantenstamm.WjBeginnMonat + "." + _Mandantenstamm.WjBeginnJahr;

                                _Mandantenstamm.WjEndeMonat =  mandant[11].Replace("\"", "").Substring(6, 2);
                                _Mandantenstamm.WjEndeJahr = mandant[11].Replace("\"", "").Substring(0, 4);
                                // The end day is the last day of the end month. Example: year
                                // 2024, month 02 gives 29, so WjEnde becomes "29.02.2024".
                                _Mandantenstamm.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(_Mandantenstamm.WjEndeJahr), Convert.ToInt32(_Mandantenstamm.WjEndeMonat)).ToString();
                                _Mandantenstamm.WjEnde = _Mandantenstamm.WjEndeTag + "." + _Mandantenstamm.WjEndeMonat + "." + _Mandantenstamm.WjEndeJahr;

                                _Mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                _Mandantenstamm.Result = true;
                                _Mandantenstamm.Provider = this.NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm",
                                   MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }

                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm",
                           MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                //******************BEGIN SALDENVORTRAG konten erkennung sachkonten personenkonten*****************
                try
                {

                    // Uses the account list to find the private account and the EV account for
                    // SkrParameter. The other parameters stay empty strings.
                    List<string> list_naturalaccountvalues = new List<string>();
                    List<string> liste_naturalaccountvalues = new List<string>();
                    string PrivatKonto = string.Empty;
                    string SachkontenLaenge = string.Empty;
                    string EVSachkonto = string.Empty;
                    string DebitorenSachkonto = string.Empty;
                    string KreditorenSachkonto = string.Empty;
                    string PrivatkontoVersteckt = string.Empty;
                    string LaengeSachkonten = string.Empty;

                    list_naturalaccountvalues = Directory.EnumerateFiles(@PathZeitraum, "*" + "_naturalaccountvalues.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list_naturalaccountvalues.Count > 0)
                    {
                        // Only the first matching account file is used, even if there are several.
                        liste_naturalaccountvalues = File.ReadAllLines(list_naturalaccountvalues[0], encoding).ToList();

                        
                        for (int i = 1; i < liste_naturalaccountvalues.Count; i++)
                        {

                            // Column 1 is the account name, compared case-insensitively by prefix.
                            // The first matching row wins.
                            if (liste_naturalaccountvalues[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("Cash-in-hand".ToLower()))
                            {
                                PrivatKonto = liste_naturalaccountvalues[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                // The Int64 round trip drops leading zeros, e.g. "001800" becomes
                                // "1800". A non-numeric number throws, and the empty catch below
                                // then skips SkrParameter entirely.
                                PrivatKonto = Convert.ToString(Convert.ToInt64(PrivatKonto));
                                break;
                            }

                        }
                        for (int i = 1; i < liste_naturalaccountvalues.Count; i++)
                        {
                            if (liste_naturalaccountvalues[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("Computer software".ToLower()))
                            {
                                EVSachkonto = liste_naturalaccountvalues[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                EVSachkonto = Convert.ToString(Convert.ToInt64(EVSachkonto));
                                break;
                            }

                        }

                        // Called only when an account file exists. Without one, the SKR parameters
                        // on the record stay unset.
                        _Mandantenstamm.SkrParameter(_Mandantenstamm, SachkontenLaenge, DebitorenSachkonto, KreditorenSachkonto, PrivatKonto, EVSachkonto, PrivatkontoVersteckt, LaengeSachkonten);
                    }
                    list_naturalaccountvalues.Clear();
                    liste_naturalaccountvalues.Clear();


                }
                catch (Exception)
                {
                }
                //******************END SALDENVORTRAG konten erkennung sachkonten personenkonten*****************

                //******************BEGIN PERSONENKONTEN L?NGENERMITTLUNG*****************
                try
                {
                    // Collects the lengths of customer numbers so Personen_Laengen can derive the
                    // personal-account length. _ListeMinimumLength gathers both customers and
                    // suppliers, while the two column lists keep them apart.
                    list = Directory.EnumerateFiles(@PathZeitraum, "*" + "_customersmasterdata.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list.Count > 0)
                    {
                        _listZahlungskonditionen = File.ReadAllLines(list[0], encoding).ToList();
                        _ListeMinimumLength = new List<int>();
                        for (int i = 1; i < _listZahlungskonditionen.Count; i++)
                        {
                            string item = _listZahlungskonditionen[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double value;
                            // A numeric number is rewritten through double, which drops leading
                            // zeros. Example: "010023" has length 6 but is counted as length 5.
                            if (Double.TryParse(item, out value))
                            { item = value.ToString(); }
                            _ListeMinimumLength.Add(item.Length);
                            _ColumnLengthDebs.Add(item.Length);
                        }
                    }
                }
                catch (Exception)
                {
                }

                // Same length collection for suppliers. It appends to _ListeMinimumLength without
                // clearing it, so the customer lengths stay in the list.
                try
                {
                    list = Directory.EnumerateFiles(@PathZeitraum, "*" + "_suppliermasterdata.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list.Count > 0)
                    {
                        _listZahlungskonditionen = new List<string>();
                        _listZahlungskonditionen = File.ReadAllLines(list[0], encoding).ToList();
                        for (int i = 1; i < _listZahlungskonditionen.Count; i++)
                        {
                            string item = _listZahlungskonditionen[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double value;
                            if (Double.TryParse(item, out value))
                            { item = value.ToString(); }
                            _ListeMinimumLength.Add(item.Length);
                            _ColumnLengthCrdt.Add(item.Length);
                        }
                    }
                }
                catch (Exception)
                {
                }


                // Called even if both person files are missing. In that case it receives empty
                // lists.
                _Mandantenstamm.Personen_Laengen(_Mandantenstamm, _ColumnLengthDebs, _ColumnLengthCrdt, _ListeMinimumLength);

                // Personen_Laengen may reset Result. A false result returns the record with an
                // empty Mandantennummer, just like a rejected export.
                if (!_Mandantenstamm.Result)
                {
                    _Mandantenstamm.Mandantennummer = string.Empty;
                    _ListeMandantenstamm.Add(_Mandantenstamm);
                    return _ListeMandantenstamm;
                }
                else
                {

                    // Marks the personal-account length as detected only when a length was
                    // actually set.
                    if (!string.IsNullOrEmpty(_Mandantenstamm.LaengePersonenkonten))
                    { _Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt"; }
                }

                //******************END PERSONENKONTEN L?NGENERMITTLUNG*****************
            }
            else
            {
                // When the manual check fails and the dialog returns OK, the rejected record is
                // returned. Any other dialog answer falls through and returns the record after the
                // tax-number step.
                if (_analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    _Mandantenstamm.Mandantennummer = string.Empty;
                    _ListeMandantenstamm.Add(_Mandantenstamm);
                    return _ListeMandantenstamm;
                }
            }

            list.Clear();
            _listZahlungskonditionen.Clear();
            _ListeMinimumLength.Clear();
            // Sachkonten length may have been set by SkrParameter. Art_Laenge marks it as detected
            // rather than entered.
            if (!string.IsNullOrEmpty(_Mandantenstamm.LaengeSachkonten))
            { _Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt"; }
            if (!string.IsNullOrEmpty(_Mandantenstamm.LaengePersonenkonten))
            { _Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt"; }

            //******************BEGIN ELSTER STEUERNUMMER****************
            List<string> _ListeSteuerNummer = new List<string>();

            // Exact file name, not a pattern. The tax number is only loaded when this file exists
            // somewhere below the folder.
            _ListeSteuerNummer = Directory.EnumerateFiles(@PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (_ListeSteuerNummer.Count > 0)
            {
                _Mandantenstamm.MandantenstammGespeichert(_Mandantenstamm, _ListeSteuerNummer);
            }
            // *************END ELSTER STEUERNUMMER***************
            // *************END EVAL MANDANTENSTAMM***************

            _ListeMandantenstamm.Add(_Mandantenstamm);
            return _ListeMandantenstamm;
        }
        /// <summary>
        /// Picks the input files by name marker, then converts them in a fixed order. Account and
        /// person master data are read before any postings.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;

            string B__Sachkonten = string.Empty;
            string B__Debitoren = string.Empty;
            string B__Kreditoren = string.Empty;
            string B__Saldo = string.Empty;
            string B___Anlagenbuchhaltung = string.Empty;
            string B___Verbindlichkeiten = string.Empty;
            string B___Finanzbuchhaltung = string.Empty;
            string B___Finanzbuchhaltung_OP = string.Empty;
            string B___Forderungen = string.Empty;
            string B___OP_Debitoren = string.Empty;
            string B___OP_Kreditoren = string.Empty;

            // Names are matched case-sensitively with Contains. This differs from the lower-case
            // check in CanConvert. If several files carry the same marker, the last one enumerated
            // wins. Each file is assigned to the first branch whose marker it contains.
            foreach (var item in Directory.EnumerateFiles(@faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fi = new FileInfo(item);
                var paramName = fi.Name;


                // Each file type is only recorded when its checkbox is on. All posting files
                // depend on Chk_Buchungen alone.
                if (paramName.Contains("_CustomersMasterData"))                                   // "Debitoren"
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        B__Debitoren = fi.FullName;
                    }
                }


                else if (paramName.Contains("_SupplierMasterData"))                               // "Kreditoren"
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        B__Kreditoren = fi.FullName;
                    }
                }

                else if (paramName.Contains("_NaturalAccountValues"))                             // "Sachkonten"
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        B__Sachkonten = fi.FullName;
                    }
                }

                else if (paramName.Contains("_AccountsOpeningBalances"))                          // "Saldenvortrag"
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        B__Saldo = fi.FullName;
                    }
                }

                else if (paramName.Contains("_FixedAssetsAccounting"))                            // "Anlagenbuchhaltung_Buchungen"
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        B___Anlagenbuchhaltung = fi.FullName;
                    }
                }
                
                else if (paramName.Contains("_PayablesAccounting"))                               // Buchungen Kreditoren
                {
                    // The payables file feeds two passes: ledger-side postings and supplier
                    // postings.
                    if (faktoren.Chk_Buchungen)
                    {
                        B___Verbindlichkeiten = fi.FullName;
                        B___OP_Kreditoren = fi.FullName;
                    }
                }

                else if (paramName.Contains("_GeneralLedgerAccountingEntries"))                   // "Finanzbuchhaltung_Buchungen"
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        B___Finanzbuchhaltung = fi.FullName;
                    }
                }

                else if (paramName.Contains("_TaxAccountingEntries"))                             // "Finanzbuchhaltung_OP"
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        B___Finanzbuchhaltung_OP = fi.FullName;
                    }
                }

                else if (paramName.Contains("_ReceivablesAccounting"))                            // Buchungen Debitoren
                {
                    // The receivables file also feeds two passes: ledger-side postings and
                    // customer postings, read from different account columns.
                    if (faktoren.Chk_Buchungen)
                    {
                        B___Forderungen = fi.FullName;
                        B___OP_Debitoren = fi.FullName;
                    }
                }

            }

            // Sachkonten runs first. Any step that fails halfway leaves its list partly filled,
            // and the following steps still run.
            if (!string.IsNullOrEmpty(B__Sachkonten))
            { Sachkonten(B__Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            // Customer master data registers its summary accounts in dictSkipkonten. That happens
            // before the posting passes, which call SkipKonto_Check.
            if (!string.IsNullOrEmpty(B__Debitoren))
            { Debitoren(B__Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B__Kreditoren))
            { Kreditoren(B__Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            
            if (!string.IsNullOrEmpty(B__Saldo))
            { BuchungenSV_Sachkonten(B__Saldo, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B___Anlagenbuchhaltung))
            { BuchungenSachkonten(B___Anlagenbuchhaltung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B___Verbindlichkeiten))
            { BuchungenSachkonten2(B___Verbindlichkeiten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B___Finanzbuchhaltung))
            { BuchungenSachkonten3(B___Finanzbuchhaltung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B___Finanzbuchhaltung_OP))
            { BuchungenSachkonten4(B___Finanzbuchhaltung_OP, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B___Forderungen))
            { BuchungenSachkonten5(B___Forderungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            // Same file as B___Forderungen, read a second time with the customer account in column
            // 24 instead of column 0.
            if (!string.IsNullOrEmpty(B___OP_Debitoren))
            { BuchungenDebitoren(B___OP_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            if (!string.IsNullOrEmpty(B___OP_Kreditoren))
            { BuchungenKreditoren(B___OP_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
        }

            // ********************************************************************************************************

        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData_LF splits each line on ";". Skip(1) drops the header row, so Fcount is
            // the data row number without the header.
            var Debitoren = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Debitoren.Skip(1))
            {
                Fcount = Fcount + 1;
                Personenkonto Sachkonto = new Personenkonto();

                try
                {
                // 1  AcntNr
                // 2  AcntName
                // 3  CntryCode
                // 4  Pcode
                // 5  City
                // 6  Addr1
                // 7  CrdtLmt
                // 8  CrAcntNr
                // 9  DbAcntNr
                // 10 InTrade
                // 11 VatNr
                // 12 RedGrNr

                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The old number loses quotes and, when numeric, its leading zeros. Example:
                    // "00010001" becomes "10001" before mapping.
                    Sachkonto.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Sachkonto.AltKonto, out value)) { Sachkonto.AltKonto = value.ToString(); } }
                    // Maps the old customer number to the new chart. The result is tested for
                    // being numeric below.
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double valid = 0;
                    // A non-numeric mapping result ends handling of the row. Without a chart
                    // change it goes to the hint list marked rejected. With a chart change it is
                    // dropped silently.
                    if (!Double.TryParse(Sachkonto.KONTO, out valid))
                    {
                        if (!faktoren.KrWechselAktiv)  // muss hier filtern, da konto_konto immer ausgabe erstellt die kann 
                        { 
                            Sachkonto.Abgelehnt = true; 

                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Sachkonto); continue; 
                        }
                        else if (faktoren.KrWechselAktiv == true) { continue; }
                    }  

                    // Scales the number only for a factor above 1. Example: 10001 with factor 10
                    // gives 100010.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    { Sachkonto.KONTO = Convert.ToString(Convert.ToInt64(Sachkonto.KONTO) * faktoren.Multiplikator_Personenkonten); }

                    // A number outside the customer range of the new chart either goes to the hint
                    // list, if the user confirms with OK, or ends the whole method. Ending the
                    // method leaves the list unsorted.
                    if (Convert.ToInt64(Sachkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (Sachkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Sachkonto); continue; }
                        else
                        { return; }
                    }

                    // Pads with zeros on the right when the number is one or two digits short.
                    // Example: target length 6 and "1234" gives "123400". A gap of three or more
                    // digits is left as is.
                    if (Convert.ToInt64(Sachkonto.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(Sachkonto.KONTO.Length) == 2)
                        { Sachkonto.KONTO = Sachkonto.KONTO + "00"; }
                        else if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(Sachkonto.KONTO.Length) == 1)
                        { Sachkonto.KONTO = Sachkonto.KONTO + "0"; }
                    }

                    Sachkonto.KURZBEZ = field[1].Replace("\"", "");
                    Sachkonto.BEZEICHNUNG = field[1].Replace("\"", "");
                    // Dots are removed from postal code and city. Columns 3-6 are country, postal
                    // code, city and street.
                    Sachkonto.PLZ = field[4].Replace("\"", "").Replace(".", string.Empty);
                    Sachkonto.ORT = field[5].Replace("\"", "").Replace(".", string.Empty);
                    Sachkonto.STRASSE = field[6].Replace("\"", "");
                    // Every "DE" substring in the country is replaced by "D".
                    Sachkonto.LAND = field[3].Replace("\"", "").Replace("DE", "D").Replace(".", string.Empty);

                    // Only a two-character country value is kept as the ISO code.
                    if (field[3].Replace("\"", "").Length == 2)
                    { Sachkonto.LandIsoCode = field[3].Replace("\"", ""); }
                            

                Sachkonto.USTID = field[10].Replace("\"", "");
                Sachkonto.VERDICHTKONTO = field[11].Replace("\"", "");

                    // A summary account from column 11 is registered once in dictSkipkonten. The
                    // ContainsKey guard is needed because Add throws on a duplicate key. The
                    // account is then mapped to the new chart.
                    if (!string.IsNullOrEmpty(Sachkonto.VERDICHTKONTO))
                    {
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Sachkonto.VERDICHTKONTO)) 
                        { kontenrahmen_Alt.dictSkipkonten.Add(Sachkonto.VERDICHTKONTO, 0); }

                        Sachkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Sachkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        // A mapped value like "4400.1" carries a sub-account. Only the main part
                        // before the dot is kept as the summary account.
                        string[] _Verdichtungskonto = Sachkonto.VERDICHTKONTO.Split('.'); 
                        if (_Verdichtungskonto.Length > 1) 
                        { Sachkonto.VERDICHTKONTO = _Verdichtungskonto[0]; }

                        // The mapping can return empty. Only a non-empty result is extended, and
                        // it must be convertible to Int64.
                        if (!string.IsNullOrEmpty(Sachkonto.VERDICHTKONTO))
                        { Sachkonto.VerdichtungskontoErweitern(Convert.ToInt64(Sachkonto.VERDICHTKONTO), faktoren); }
                    }

                    Sachkonto.TypKonto = "D";

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Sachkonto);
                }
                catch (Exception ex)
                {
                    // The row error dialog decides what happens next: OK skips the row, any other
                    // answer ends the method without sorting.
                    var ErrorMudak = Sachkonto.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Debitoren.Clear();
            // Sorted numerically. Every stored KONTO already passed Convert.ToInt64 in the range
            // check, so the sort key cannot fail on these entries.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Supplier master data, built the same way as the customer data but with the supplier
        /// range and column layout.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var Kreditoren = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Kreditoren.Skip(1))
            {
                Fcount = Fcount + 1;
                Personenkonto Sachkonto = new Personenkonto();

                try
                {
                // 1  AcntNr
                // 2  AcntName
                // 3  CntryCode
                // 4  Pcode
                // 5  City
                // 6  Addr1
                // 7  InHand
                // 8  LtrDelay
                // 9  ChgDlTaxRt

                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Sachkonto.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Sachkonto.AltKonto, out value)) { Sachkonto.AltKonto = value.ToString(); } }
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double valid = 0;
                    if (!Double.TryParse(Sachkonto.KONTO, out valid))
                    {
                        if (!faktoren.KrWechselAktiv)  // muss hier filtern, da konto_konto immer ausgabe erstellt die kann 
                        {
                            Sachkonto.Abgelehnt = true; ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Sachkonto); continue;
                        }
                        else if (faktoren.KrWechselAktiv == true) { continue; }
                    }

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    { Sachkonto.KONTO = Convert.ToString(Convert.ToInt64(Sachkonto.KONTO) * faktoren.Multiplikator_Personenkonten); }

                    // Range check against the supplier range of the new chart. Cancelling the
                    // dialog ends the method without sorting.
                    if (Convert.ToInt64(Sachkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (Sachkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Sachkonto); continue; }
                        else
                        { return; }
                    }

                    if (Convert.ToInt64(Sachkonto.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(Sachkonto.KONTO.Length) == 2)
                        { Sachkonto.KONTO = Sachkonto.KONTO + "00"; }
                        else if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(Sachkonto.KONTO.Length) == 1)
                        { Sachkonto.KONTO = Sachkonto.KONTO + "0"; }
                    }

                    Sachkonto.KURZBEZ = field[1].Replace("\"", "");
                    Sachkonto.BEZEICHNUNG = field[1].Replace("\"", "");
                    // In this file the columns are shifted by one against the customer file: 2 is
                    // country, 3 postal code, 4 city, 5 street.
                    Sachkonto.PLZ = field[3].Replace("\"", "").Replace(".", string.Empty);
                    Sachkonto.ORT = field[4].Replace("\"", "").Replace(".", string.Empty);
                    Sachkonto.STRASSE = field[5].Replace("\"", "").Replace(".", string.Empty);
                    Sachkonto.LAND = field[2].Replace("\"", "").Replace("DE", "D").Replace(".", string.Empty);

                    if (field[2].Replace("\"", "").Length == 2)
                    { Sachkonto.LandIsoCode = field[2].Replace("\"", ""); }

                    // Column 8 is used as the summary account and registered in dictSkipkonten as
                    // with customers.
                    Sachkonto.VERDICHTKONTO = field[8].Replace("\"", "");

                    if (!string.IsNullOrEmpty(Sachkonto.VERDICHTKONTO))
                    {
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Sachkonto.VERDICHTKONTO))
                        { kontenrahmen_Alt.dictSkipkonten.Add(Sachkonto.VERDICHTKONTO, 0); }

                        Sachkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Sachkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        string[] _Verdichtungskonto = Sachkonto.VERDICHTKONTO.Split('.');
                        if (_Verdichtungskonto.Length > 1)
                        { Sachkonto.VERDICHTKONTO = _Verdichtungskonto[0]; }

                        if (!string.IsNullOrEmpty(Sachkonto.VERDICHTKONTO))
                        { Sachkonto.VerdichtungskontoErweitern(Convert.ToInt64(Sachkonto.VERDICHTKONTO), faktoren); }
                    }

                    Sachkonto.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Sachkonto);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Sachkonto.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Kreditoren.Clear();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// General ledger accounts from the natural-account file. Some rows may also produce a
        /// sub-account.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var Sachkonten = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Sachkonten.Skip(1))
            {
                Fcount = Fcount + 1;
                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                // 1  AcntNr
                // 2  AcntName
                // 3  Nature
                // 4  AcntTyp

                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Sachkonto.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Sachkonto.AltKonto, out value)) { Sachkonto.AltKonto = value.ToString(); } }
                    // Uses the general-ledger mapping, not the personal-account one.
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double kontoCheck;
                    // A non-numeric result ends handling of the row, with the same rules as for
                    // personal accounts.
                    if (!Double.TryParse(Sachkonto.KONTO, out kontoCheck))
                    {
                        if (!faktoren.KrWechselAktiv)  // muss hier filtern, da konto_konto immer ausgabe erstellt die kann 
                        { 
                            Sachkonto.Abgelehnt = true; 

                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonto); continue; 
                        }
                        else if (faktoren.KrWechselAktiv == true) { continue; }
                    }

                    Sachkonto.KURZBEZ = field[1].Replace("\"", "");

                    // Accounts whose name contains "NICHT VERWENDEN" are skipped. The test is
                    // case-sensitive.
                    if (Sachkonto.KURZBEZ.Contains("NICHT VERWENDEN"))
                    { continue; }

                    Sachkonto.BEZEICHNUNG = field[1].Replace("\"", "");

                    // A mapped number with a dot denotes a sub-account. Example: "4400.1" gives
                    // main account 4400 and sub-account 1. The name moves to the sub-account, and
                    // the main account's names are cleared.
                    string[] Unterkonten = Sachkonto.KONTO.Split('.');

                    if (Unterkonten.Length > 1)
                    {
                        Sachkonto.KONTO = Unterkonten[0];
                        Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Unterkonten[1], Sachkonto.BEZEICHNUNG, Unterkonten[0]);
                        Sachkonto.KURZBEZ = "";
                        Sachkonto.BEZEICHNUNG = "";
                    }

                    { double value; if (Double.TryParse(Sachkonto.KONTO, out value)) { Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren); } }

                    // Accounts above the upper ledger bound are dropped without a hint. A KONTO
                    // that is still non-numeric throws here and goes to the row error dialog.
                    if (Convert.ToInt64(Sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten) { continue; }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);
                    // A sub-account is only added when UnterkontoSachkontoErmitteln set
                    // SATZARTUKTO to "UK".
                    if (Unterkonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto); }
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Sachkonto.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }

            Sachkonten.Clear();
            // Both lists are sorted numerically after all rows. An early return from the error
            // dialog skips this step.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        // ********************************************************************************************************

        private void BuchungenSV_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    // 1  AcntNr
                    // 2  Scenario
                    // 3  SuppId
                    // 4  EntryDesc
                    // 5  EntState
                    // 6  BaType
                    // 7  DocDate
                    // 8  EntDate
                    // 9  OpnBlnc
                    // 10 OpnBlncAbs
                    // 11 PostMth
                    // 12 DbLcBlnc
                    // 13 CrLcBlnc
                    // 14 TotLcBlnc


                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    // The skip check uses the integer form for numeric numbers, e.g. "0100" is
                    // checked as "100". This matches the keys written without leading zeros.
                    // Skipped accounts produce no posting.
                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    // Ermitteln_Konto may flag the posting as rejected. Rejected postings go to
                    // the hint list and are not imported.
                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                    // Opening balances are always booked in fiscal month 1, dated at the start of
                    // the fiscal year.
                    Buchung.WjMonat = 1;
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR = "SV";
                    Buchung.BUCHUNGSTEXT = "Saldovortrag";

                    // Columns 12 and 13 are the debit and credit balances. An empty value counts
                    // as 0. A non-numeric value throws and goes to the row error dialog.
                    if (string.IsNullOrEmpty(field[12].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[12].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[13].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[13].Replace("\"", "")); }
                    // The amount is debit minus credit, rounded to cents. Example: 150.00 and
                    // 40.25 give 109.75. A result of 0 produces no posting.
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.BetragSaldovortrag = Buchung.BETRAG;
                    Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    // Key "7" marks an opening-balance posting. The balance amount is carried in
                    // BetragSaldovortrag as well.
                    Buchung.BUCHUNGSSL = "7";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        /// <summary>
        /// Fixed-asset postings, booked against the clearing account with key "4". A posting that
        /// touches an opening-balance account gets key "7" instead.
        /// </summary>
        private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)  // "FixedAssetsAccounting"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    // 1  AcntNr
                    // 2  Scenario
                    // 3  SuppId
                    // 4  AssetId
                    // 5  EntryDesc
                    // 6  EntDate
                    // 7  PostMth
                    // 8  DbLcBlnc
                    // 9  CrLcBlnc
                    // 10 TotLcBlnc


                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    // Column 29 holds the document date, which must parse as a date. It is checked
                    // against the booking day of the fiscal year.
                    Buchung.BELEGDATUM = field[29].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    // The fiscal month is the first two characters of column 11. Example: "03..."
                    // gives month 3, which BuchungsMonat turns into the booking day.
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0,2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR = field[30].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[25].Replace("\"", "").Replace(";", "-");

                    // Columns 20 and 21 are debit and credit. This layout is shared by all posting
                    // passes below.
                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    // When either side is the opening-balance account for ledger, customers or
                    // suppliers, the posting becomes key "7" with its amount as opening balance.
                    // Convert.ToInt32 throws for numbers above the Int32 range, which sends the
                    // row to the error dialog.
                    if (Convert.ToInt32(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt32(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    { Buchung.BUCHUNGSSL = "7"; Buchung.BetragSaldovortrag = Buchung.BETRAG; }

                    else if (Convert.ToInt32(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt32(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    { Buchung.BUCHUNGSSL = "7"; Buchung.BetragSaldovortrag = Buchung.BETRAG; }

                    else if (Convert.ToInt32(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt32(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    { Buchung.BUCHUNGSSL = "7"; Buchung.BetragSaldovortrag = Buchung.BETRAG; }

                    else { Buchung.BUCHUNGSSL = "4"; }

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        /// <summary>
        /// Payables on the ledger side, booked against the clearing account. The document date is
        /// in column 37, the document number in column 28.
        /// </summary>
        private void BuchungenSachkonten2(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)   // "PayablesAccounting"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = field[37].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0, 2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR2 = field[28].Replace("\"", ""); 
                    Buchung.BELEGNR = field[28].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[25].Replace("\"", "").Replace(";", "-");

                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        /// <summary>
        /// General-ledger postings. The document date is in column 12 and the text in column 16,
        /// which differs from the other files.
        /// </summary>
        private void BuchungenSachkonten3(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)   // "GeneralLedgerAccountingEntries"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = field[12].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0, 2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR2 = field[28].Replace("\"", ""); 
                    Buchung.BELEGNR = field[28].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[16].Replace("\"", "").Replace(";", "-");

                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        /// <summary>
        /// Tax postings. The document date is in column 30 and the document number in column 24.
        /// </summary>
        private void BuchungenSachkonten4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)  // "TaxAccountingEntries"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = field[30].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0, 2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR = field[24].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[25].Replace("\"", "").Replace(";", "-");

                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        /// <summary>
        /// Receivables on the ledger side, using the account in column 0. The same file is read
        /// again by BuchungenDebitoren with the customer account.
        /// </summary>
        private void BuchungenSachkonten5(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)  // "ReceivablesAccounting"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    // 01 AcntNr
                    // 02 Scenario
                    // 03 EntryNr
                    // 04 EntryDesc
                    // 05 Indx
                    // 06 EntState
                    // 07 BaType
                    // 08 JnType
                    // 09 AuxilOrBank
                    // 10 Curr
                    // 11 PostMth
                    // 12 DocDate
                    // 13 Duty
                    // 14 Scale
                    // 15 CurRate
                    // 16 DocSeqNr
                    // 17 SuppId
                    // 18 CDim1
                    // 19 CDim2
                    // 20 CDim3
                    // 21 RefEntryNr
                    // 22 AcntVatSp
                    // 23 FallBkVatSp
                    // 24 DocType
                    // 25 DocGrpId
                    // 26 DocNr
                    // 27 DocDate
                    // 28 EntDate
                    // 29 InvType
                    // 30 InvNr
                    // 31 DocBlnc
                    // 32 OpnSettlOrder
                    // 33 PayDate
                    // 34 Ccys
                    // 35 AgeLims
                    // 36 AuxL4Name

                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[0].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = field[38].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0, 2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR = field[29].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[25].Replace("\"", "").Replace(";", "-");

                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }

        // ********************************************************************************************************

        private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)  // "ReceivablesAccounting"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    // 01 AcntNr
                    // 02 Scenario
                    // 03 EntryNr
                    // 04 EntryDesc
                    // 05 Indx
                    // 06 EntState
                    // 07 BaType
                    // 08 JnType
                    // 09 AuxilOrBank
                    // 10 Curr
                    // 11 PostMth
                    // 12 DocDate
                    // 13 Duty
                    // 14 Scale
                    // 15 CurRate
                    // 16 DocSeqNr
                    // 17 SuppId
                    // 18 CDim1
                    // 19 CDim2
                    // 20 CDim3
                    // 21 RefEntryNr
                    // 22 AcntVatSp
                    // 23 FallBkVatSp
                    // 24 DocType
                    // 25 DocGrpId
                    // 26 DocNr
                    // 27 DocDate
                    // 28 EntDate
                    // 29 InvType
                    // 30 InvNr
                    // 31 DocBlnc
                    // 32 OpnSettlOrder
                    // 33 PayDate
                    // 34 Ccys
                    // 35 AgeLims
                    // 36 AuxL4Name

                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 24 holds the personal account number for this pass, not column 0.
                    Buchung.AltKonto = field[24].Replace("\"", "");
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = field[38].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0, 2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR = field[29].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[25].Replace("\"", "").Replace(";", "-");

                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        /// <summary>
        /// Supplier postings from the payables file, with the account from column 24. The amount
        /// sign is inverted.
        /// </summary>
        private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)  // "PayablesAccounting"
        {
            var Buchungssatz = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int Fcount = 0;
            foreach (var field in Buchungssatz.Skip(1))
            {
                Fcount = Fcount + 1;
                Buchung Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.AltKonto = field[24].Replace("\"", "");
                    // Rows without a supplier account are skipped before any mapping.
                    if (string.IsNullOrEmpty(Buchung.AltKonto)) { continue; }
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { Buchung.AltKonto = value.ToString(); } }

                    bool chk = false;
                    { double value; if (Double.TryParse(Buchung.AltKonto, out value)) { chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); } else { chk = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); } }
                    if (chk) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();

                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    Buchung.BELEGDATUM = field[37].Replace("\"", "");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.WjMonat = Convert.ToInt32(field[11].Replace("\"", "").Substring(0, 2));
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    Buchung.BELEGNR2 = field[28].Replace("\"", "");
                    Buchung.BELEGNR = field[28].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = field[25].Replace("\"", "").Replace(";", "-");

                    if (string.IsNullOrEmpty(field[20].Replace("\"", ""))) { Buchung.BetragSoll = 0; } else { Buchung.BetragSoll = Convert.ToDouble(field[20].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(field[21].Replace("\"", ""))) { Buchung.BetragHaben = 0; } else { Buchung.BetragHaben = Convert.ToDouble(field[21].Replace("\"", "")); }
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);

                    if (Buchung.BETRAG == 0) { continue; }

                    // Kreditoren druncheln
                    Buchung.BETRAG = Buchung.BETRAG * -1;

                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchung.BUCHUNGSSL = "4";

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    var ErrorMudak = Buchung.ErrorResult(ex, (Fcount));
                    if (ErrorMudak.ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            Buchungssatz.Clear();
        }
        // ********************************************************************************************************


        #endregion


    }
}
