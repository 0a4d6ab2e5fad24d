/*
 * Imports a folder of tab-separated text exports into the converter's model: client master data,
 * the accounts list, debtor and creditor accounts, postings and a balance list. CanConvert
 * recognises the export by its file names. MandantenstammAusWirtschaftsjahr builds one client
 * record from the company file, the accounts list and the lengths of the person account numbers.
 * DatenEinlesen then assigns each export file to one reader by a substring of its name and calls
 * the readers in a fixed order: accounts, debtors, creditors, postings, then the balance list.
 * Every reader skips the header row, strips double quotes, converts old account numbers through
 * kontenrahmen_Alt and appends to lists on the ThirdPartyProvidersImport passed in, or to its
 * static hint lists for rejected accounts. All reads use the encoding property.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for one export format. Most of its properties are fixed answers to the host's
    /// settings dialog; the real work is in the two entry points MandantenstammAusWirtschaftsjahr
    /// and DatenEinlesen and in the private readers that DatenEinlesen calls.
    /// </summary>
    class Netsuite : IThirdPartyProvider
    {
        #region Properties

        /// <summary>
        /// Fixed posting style: every posting built below gets the clearing account
        /// faktoren.Neu_Skr_VerrechnungsKonto as its offset account rather than a real counter
        /// account from the export.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// The chk_* pairs are constants. Buchungen, Debitoren, Finanzbuchhaltung, Kreditoren,
        /// Sachkonten and SaldenListen are enabled and checked. Anlagenbuchhaltung and OpListen are
        /// disabled and unchecked. Mandant is disabled but checked, so the user cannot turn it off.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;

        public bool chk_Anlagenbuchhaltung_Checked => false;

        public bool chk_Buchungen_Enabled => true;

        public bool chk_Buchungen_Checked => true;

        public bool chk_Debitoren_Enabled => true;

        public bool chk_Debitoren_Checked => true;

        public bool chk_Finanzbuchhaltung_Enabled => true;

        public bool chk_Finanzbuchhaltung_Checked => true;

        public bool chk_Kreditoren_Enabled => true;

        public bool chk_Kreditoren_Checked => true;

        public bool chk_Mandant_Enabled => false;

        public bool chk_Mandant_Checked => true;

        public bool chk_OpListen_Enabled => false;

        public bool chk_OpListen_Checked => false;

        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;

        public bool chk_SaldenListen_Enabled => true;

        public bool chk_SaldenListen_Checked => true;

        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => true;

        public bool skipKonten_Standard => true;

        /// <summary>
        /// The prefix options are all switched off, and both prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => false;

        public int Praefix_Txt_Debitoren_Value => 0;

        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// The class does not override ToString, so this is the namespace-qualified type name.
        /// Callers take Split('.').Last() of it, which yields "Netsuite".
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// The only settings flag here that starts true and can be changed from outside.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Used for every file read in this class, including the PrepareData calls in the readers.
        /// The default is UTF-8.
        /// </summary>
        public Encoding encoding {get;set;} = Encoding.UTF8;

        #endregion

        #region Methods

        /// <summary>
        /// Returns true only when the given names contain both "company" and "genledger", compared
        /// in lower case against the file name without its directory. Both flags can come from one
        /// file. Example: {"Company.txt", "GenLedger_2023.txt"} gives true; {"company.txt"} alone
        /// gives false, and so does an empty sequence.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool result;
            string CheckName = "company", CheckName1 = "genledger";
            bool flag = false;
            bool flag1 = false;
            foreach (string Filename in FremdanbieterInfos)
            {
                var fileinfo = new FileInfo(Filename);
                string filename = fileinfo.Name;
                if (filename.ToLower().Contains(CheckName))
                {
                    flag = true;
                }

                if (filename.ToLower().Contains(CheckName1))
                {
                    flag1 = true;
                }
            }

            // The non-short-circuit & gives the same result as && here because both operands are
            // plain bools.
            result = flag & flag1;
            return result;
        }

        /// <summary>
        /// The names this provider answers to. SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            var list = new List<string>();
            list.Add("Netsuite");
            return list;
        }

        /// <summary>
        /// Returns true only for an exact, case-sensitive match with a name from EmbeddedProvider,
        /// so "Netsuite" matches but "netsuite" does not.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            List<string> list0 = EmbeddedProvider();
            foreach (string item in list0)
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Builds the client record for one fiscal-year folder and always returns a list with
        /// exactly one Mandantenstamm. On failure that record has an empty Mandantennummer. The
        /// company file supplies address, currency and year. The first "kasse" and "edv" accounts
        /// from the accounts list go to SkrParameter. Number lengths from the debtor and creditor
        /// master files go to Personen_Laengen. A saved dtb_mandant2.csv, if one is found, is
        /// applied last. Read errors are shown in message boxes or ignored; they are not thrown.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var analyse = new Analyse();
            var list = new List<Mandantenstamm>();
            FileInfo fileinfo;
            string filename;
            List<string> list0 = new List<string>(), list1 = new List<string>(), list2 = new List<string>();
            // property for length reading in provider class

            List<int> ppLen = new List<int>();
            // Lengths of normalised person account numbers. allLen receives only debtor lengths,
            // ppLen only creditor lengths, and pcLen both, because pcLen is reset before the
            // debtor file is read.
            List<int> pcLen = new List<int>();
            List<int> allLen = new List<int>();

            // One record is filled step by step by all the blocks below. Later steps overwrite
            // what earlier ones set.
            var mandantenstamm = new Mandantenstamm();
            // Only "manuell" runs the manual provider check, which sets Result. Any other value
            // trusts the automatic detection and marks the record valid.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // If the manual check failed and ErrorResult answers "OK", the empty record is
            // returned at once. With any other answer, control falls through to the shared tail
            // below and the record is still returned with whatever it holds.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    list.Add(mandantenstamm);
                    return list;
                }
            }
            else
            {
                List<string> MandantenFileList = new List<string>();
                // Searches the whole folder tree. Exactly one index.xml, or none, lets the import
                // go on.
                MandantenFileList = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // More than one index.xml under the folder means several years lie in it. The
                // error is reported with the class's short name, and the record is returned
                // invalid.
                if (MandantenFileList.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(MandantenFileList.Count, NameDerKlasse.Split('.').Last());
                    MandantenFileList.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    list.Add(mandantenstamm);
                    return list;
                }

                try
                {
                    // The outer try only catches errors from the directory enumeration itself.
                    // Per-file errors are handled by the inner try.
                    foreach (var Filename in Directory.EnumerateFiles(PathZeitraum, "company*.txt".ToLower(), SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(Filename);
                        filename = fileinfo.FullName;
                        try
                        {
                            // The first line is treated as a header, so the loop starts at index
                            // 1. Every data row overwrites the same fields, which means the last
                            // row of the last company file found wins.
                            list0 = File.ReadAllLines(filename, encoding).ToList();
                            for (int i = 1; i < list0.Count; i++)
                            {
                                // A row needs at least 11 tab-separated columns. A shorter row
                                // throws, the inner catch shows the message, and the remaining
                                // rows of that file are skipped.
                                string[] Splitter = list0[i].Split('\t');
                                mandantenstamm.UstID = Splitter[1].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.Kurzbezeichnung = Splitter[2].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.Name1 = mandantenstamm.Kurzbezeichnung;
                                mandantenstamm.Strasse = Splitter[3].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.Plz = Splitter[4].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.Ort = Splitter[5].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.EuLand = Splitter[6].Replace("\"", string.Empty).TrimEnd();
                                // The year column drops quotes and the "FY " marker, for example
                                // "FY 2023" becomes "2023". The fiscal-year dates below are built
                                // from this value.
                                mandantenstamm.Jahr = Splitter[7].Replace("\"", string.Empty).Replace("FY ", string.Empty).TrimEnd();
                                mandantenstamm.Hauswaehrung = Splitter[8].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.Telefon1 = Splitter[9].Replace("\"", string.Empty).TrimEnd();
                                mandantenstamm.Fax = Splitter[10].Replace("\"", string.Empty).TrimEnd();
                                // The fiscal year is always taken as the calendar year. With Jahr
                                // "2023" this gives WjBeginn "01.01.2023" and WjEnde "31.12.2023".
                                mandantenstamm.WjBeginnTag = "01";
                                mandantenstamm.WjBeginnMonat = "01";
                                mandantenstamm.WjBeginnJahr = mandantenstamm.Jahr;
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEndeTag = "31";
                                mandantenstamm.WjEndeMonat = "12";
                                mandantenstamm.WjEndeJahr = mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                // Records the folder of the company file; the import later works
                                // from this path.
                                mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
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
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    List<string> list0a = new List<string>();
                    List<string> list0b = new List<string>();
                    string Skonto = string.Empty;
                    string Dkonto = string.Empty;
                    string Kkonto = string.Empty;
                    string KassenKonto = string.Empty;
                    string EDVKonto = string.Empty;
                    string EncKonto = string.Empty;
                    string Enc42 = string.Empty;
                    // Only the first accounts-list file found is read. If none exists,
                    // SkrParameter is not called at all.
                    list0a = Directory.EnumerateFiles(PathZeitraum, "accountslist*.*".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list0a.Count > 0)
                    {
                        list0b = File.ReadAllLines(list0a[0], encoding).ToList();
                        for (int i = 1; i < list0b.Count; i++)
                        {
                            // Column 1 is the account name and column 0 the number. Only the first
                            // row whose name begins with "kasse" (case-insensitive) is used. The
                            // Int64 round trip removes leading zeros, so "01000" becomes "1000".
                            if (list0b[i].Split('\t').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                // Every "S" is removed before the Int64 conversion. A value that
                                // is still not numeric throws, and the catch then reports it and
                                // skips SkrParameter entirely.
                                KassenKonto = list0b[i].Split('\t').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                KassenKonto = Convert.ToString(Convert.ToInt64(KassenKonto));
                                break;
                            }
                        }
                        // Same search for the first account whose name begins with "edv", done as
                        // a separate pass over the same rows.
                        for (int i = 1; i < list0b.Count; i++)
                        {
                            if (list0b[i].Split('\t').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDVKonto = list0b[i].Split('\t').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                EDVKonto = Convert.ToString(Convert.ToInt64(EDVKonto));
                                break;
                            }
                        }

                        // The remaining parameters are passed as empty strings, since this format
                        // supplies only the two accounts found above.
                        mandantenstamm.SkrParameter(mandantenstamm, Skonto, Dkonto, Kkonto, KassenKonto, EDVKonto, Enc42, EncKonto);
                    }

                    list0a.Clear();
                    list0b.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    // Debtor master file: the first match is read, and its column 0 holds the
                    // account number. Any exception ends this step silently and keeps the lengths
                    // gathered so far.
                    list0 = Directory.EnumerateFiles(PathZeitraum, "receivable_master_data*.*".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list0.Count > 0)
                    {
                        list2 = File.ReadAllLines(list0[0], encoding).ToList();
                        pcLen = new List<int>();
                        for (int i = 1; i < list2.Count; i++)
                        {
                            string Test = list2[i].Split('\t').ElementAt(0).Replace("\"", string.Empty);
                            // Numbers are normalised through double before their length is taken,
                            // so "010000" counts as "10000" with length 5. Text that does not
                            // parse is measured as it stands.
                            if (double.TryParse(Test, out double Int42))
                            {
                                Test = Int42.ToString();
                            }
                            pcLen.Add(Test.Length);
                            allLen.Add(Test.Length);
                        }
                    }
                }
                catch (Exception)
                {
                }

                try
                {
                    // Creditor master file, read the same way. Its lengths go to pcLen and ppLen
                    // but not to allLen.
                    list0 = Directory.EnumerateFiles(PathZeitraum, "payable_master_data*.*".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list0.Count > 0)
                    {
                        list2 = new List<string>();
                        list2 = File.ReadAllLines(list0[0], encoding).ToList();
                        for (int i = 1; i < list2.Count; i++)
                        {
                            string Test = list2[i].Split('\t').ElementAt(0).Replace("\"", string.Empty);
                            if (double.TryParse(Test, out double Int42))
                            {
                                Test = Int42.ToString();
                            }

                            pcLen.Add(Test.Length);
                            ppLen.Add(Test.Length);
                        }
                    }
                }
                catch (Exception)
                {
                }

                /////reading lengths/////
                mandantenstamm.Personen_Laengen(mandantenstamm, allLen, ppLen, pcLen);
                
                // Result is checked again after the lengths have been handed to Personen_Laengen.
                // An invalid record is returned with an empty Mandantennummer.
                if(!mandantenstamm.Result)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    list.Add(mandantenstamm);
                    return list;
                }

                if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                {
                    mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                }
            }

            // Shared tail, reached by the valid path and also by a failed manual check whose error
            // dialog was not answered "OK".
            list0.Clear();
            list2.Clear();
            pcLen.Clear();
            // A length that has been filled in is marked as "ermittelt". The person-account mark
            // is repeated here because the failed-check path skips the one inside the block.
            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
            {
                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }

            if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
            {
                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }

            List<string> list3 = new List<string>();
            // Looks for a saved client file under the folder by exact name. Every match is passed
            // on, and MandantenstammGespeichert receives them all.
            list3 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (list3.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, list3);
            }

            list.Add(mandantenstamm);
            return list;
        }
        /// <summary>
        /// Main import. It scans every *.txt file under Path_Import and assigns each file to one
        /// reader slot by the first name substring that matches in the else-if chain. A slot is
        /// only filled if its checkbox in faktoren is set, and when several files match the same
        /// slot, the last one enumerated wins. Master data is read before postings, so account
        /// lists are filled before any posting is built.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fileInfo;

            string saldenliste = string.Empty;

            string sachkonten = string.Empty;

            string debitoren = string.Empty;
            string kreditoren = string.Empty;
            string buchungen_sachkonten = string.Empty;
            string buchungen_debitoren = string.Empty;
            string buchungen_kreditoren = string.Empty;

            // Names are compared in lower case, so "Receivables.TXT" fills the same slot as
            // "receivables.txt".
            foreach (var filenamepath in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(filenamepath);
                string filename = fileInfo.Name.ToLower();
                if (filename.Contains("receivable_master_data"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        debitoren = fileInfo.FullName;
                    }
                }
                else if (filename.Contains("payable_master_data"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        kreditoren = fileInfo.FullName;
                    }
                }
                else if (filename.Contains("accountslist"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        sachkonten = fileInfo.FullName;
                    }
                }
                else if (filename.Contains("genledger"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungen_sachkonten = fileInfo.FullName;
                    }
                }
                else if (filename.Contains("receivables"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungen_debitoren = fileInfo.FullName;
                    }
                }
                else if (filename.Contains("payables"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungen_kreditoren = fileInfo.FullName;
                    }
                }
                else if (filename.Contains("account_balances"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        saldenliste = fileInfo.FullName;
                    }
                }
            }

            if (!string.IsNullOrEmpty(sachkonten))
            {
                Sachkonten(sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(debitoren))
            {
                Debitoren(debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(kreditoren))
            {
                Kreditoren(kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // 0 reads the three detailed posting files. 1 instead builds monthly postings from the
            // balance list. Any other value creates no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(buchungen_sachkonten))
                {
                    BuchungenSachkonten(buchungen_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }

                if (!string.IsNullOrEmpty(buchungen_debitoren))
                {
                    BuchungenDebitoren(buchungen_debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }

                if (!string.IsNullOrEmpty(buchungen_kreditoren))
                {
                    BuchungenKreditoren(buchungen_kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(saldenliste))
                {
                    Buchungen_Saldenliste(saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // The balance list is read whenever it was found. If it is missing, or its checkbox is
            // off so the slot stayed empty, a message box reports it and nothing else happens.
            if (!string.IsNullOrEmpty(saldenliste))
            {
                Saldenliste(saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Reads the debtor master file into ListeStammDebitoren. Each data row is converted to the
        /// new account number, padded, optionally multiplied, checked against the debtor range and
        /// then filled with name and address. Rows that cannot be converted or fall out of range go
        /// to the static hint list. A cancel answer in a dialog ends the method early and skips the
        /// final sort.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Splits every line on tabs. The first entry is the header and is skipped below, so
            // Zeile counts data rows starting at 1 for error messages.
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var stammdebitoren = new Personenkonto();
                try
                {
                    stammdebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammdebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 0 holds the old account number. A numeric value is normalised through
                    // double, so leading zeros disappear: "0012345" becomes "12345".
                    stammdebitoren.AltKonto = ListData[0].Replace("\"", string.Empty);
                    if (double.TryParse(stammdebitoren.AltKonto, out double Int42))
                    {
                        stammdebitoren.AltKonto = Int42.ToString();
                    }

                    // KrWechselAktiv is passed to the converter. A result that is not numeric
                    // means the account could not be mapped.
                    stammdebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammdebitoren.AltKonto, faktoren.KrWechselAktiv);
                    // With a change of chart of accounts active, an unmapped account is dropped
                    // silently. Without one, it is marked Abgelehnt and collected in the static
                    // hint list.
                    if (!double.TryParse(stammdebitoren.KONTO, out Int42))
                    {
                        if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == false)
                        {
                            stammdebitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdebitoren);
                            continue;
                        }
                    }

                    // Only a shortfall of one or two digits is filled, and the zeros are appended
                    // on the right. With target length 6, "1234" becomes "123400" and "12345"
                    // becomes "123450"; "123" is left unpadded.
                    if (Convert.ToInt64(stammdebitoren.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(stammdebitoren.KONTO.Length) == 2L)
                        {
                            stammdebitoren.KONTO = stammdebitoren.KONTO + "00";
                        }
                        else if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(stammdebitoren.KONTO.Length) == 1L)
                        {
                            stammdebitoren.KONTO = stammdebitoren.KONTO + "0";
                        }
                    }

                    // Applied after the padding. With a multiplier of 10, "12345" becomes
                    // "123450". This and the range check throw on non-integer text, which sends
                    // the row to the catch.
                    if (faktoren.Multiplikator_Personenkonten > 1L)
                    {
                        stammdebitoren.KONTO = Convert.ToString(Convert.ToInt64(stammdebitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The range limits are inclusive. A number outside them triggers a dialog: OK
                    // collects the account for the hint list and moves on; any other answer
                    // abandons the rest of the file.
                    if (Convert.ToInt64(stammdebitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammdebitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (stammdebitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdebitoren);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // Column 2 fills both the short and the long name, and column 1 is not read. A
                    // row needs at least nine columns, otherwise the index error goes to the
                    // catch.
                    stammdebitoren.KURZBEZ = ListData[2].Replace("\"", string.Empty);
                    stammdebitoren.BEZEICHNUNG = ListData[2].Replace("\"", string.Empty);
                    stammdebitoren.BEZEICHNUNG2 = ListData[3].Replace("\"", string.Empty);
                    stammdebitoren.PLZ = ListData[4].Replace("\"", string.Empty);
                    stammdebitoren.ORT = ListData[5].Replace("\"", string.Empty);
                    stammdebitoren.Landname = ListData[6].Replace("\"", string.Empty);
                    stammdebitoren.USTID = ListData[7].Replace("\"", string.Empty);
                    stammdebitoren.STEUERNUMMER = ListData[8].Replace("\"", string.Empty);

                    stammdebitoren.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stammdebitoren);
                }
                catch (Exception ex)
                {
                    // ErrorResult decides per failing row: "OK" skips the row; any other answer
                    // stops the import of this file without sorting.
                    if (stammdebitoren.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
            // The whole list is sorted numerically by KONTO, including entries already present
            // before this call, so "9999" sorts before "10000".
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy((Personenkonto k) => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Mirror of Debitoren for the creditor master file. It uses the creditor range, type "K"
        /// and ListeStammKreditoren, with the same padding, multiplier, rejection and dialog rules.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var stammkreditoren = new Personenkonto();
                try
                {
                    stammkreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammkreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammkreditoren.AltKonto = ListData[0].Replace("\"", string.Empty);
                    if (double.TryParse(stammkreditoren.AltKonto, out double Int42))
                    {
                        stammkreditoren.AltKonto = Int42.ToString();
                    }

                    stammkreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammkreditoren.AltKonto, faktoren.KrWechselAktiv);
                  
                    // As for debtors: dropped when KrWechselAktiv is set, otherwise marked
                    // Abgelehnt and collected for the hint list.
                    if (!double.TryParse(stammkreditoren.KONTO, out Int42))
                    {
                        if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == false)
                        {
                            stammkreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammkreditoren);
                            continue;
                        }
                    }

                    if (Convert.ToInt64(stammkreditoren.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(stammkreditoren.KONTO.Length) == 2L)
                        {
                            stammkreditoren.KONTO = stammkreditoren.KONTO + "00";
                        }
                        else if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(stammkreditoren.KONTO.Length) == 1L)
                        {
                            stammkreditoren.KONTO = stammkreditoren.KONTO + "0";
                        }
                    }


                    if (faktoren.Multiplikator_Personenkonten > 1L)
                    {
                        stammkreditoren.KONTO = Convert.ToString(Convert.ToInt64(stammkreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Checked against Neu_Skr_Von_Kreditoren and Neu_Skr_Bis_Kreditoren,
                    // inclusive; the dialog text names "Kreditoren".
                    if (Convert.ToInt64(stammkreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stammkreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (stammkreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammkreditoren);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    

                    stammkreditoren.KURZBEZ = ListData[2].Replace("\"", string.Empty);
                    stammkreditoren.BEZEICHNUNG = ListData[2].Replace("\"", string.Empty);
                    stammkreditoren.BEZEICHNUNG2 = ListData[3].Replace("\"", string.Empty);
                    stammkreditoren.PLZ = ListData[4].Replace("\"", string.Empty);
                    stammkreditoren.ORT = ListData[5].Replace("\"", string.Empty);
                    stammkreditoren.Landname = ListData[6].Replace("\"", string.Empty);
                    stammkreditoren.USTID = ListData[7].Replace("\"", string.Empty);
                    stammkreditoren.STEUERNUMMER = ListData[8].Replace("\"", string.Empty);

                    stammkreditoren.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stammkreditoren);
                }
                catch (Exception ex)
                {
                    if (stammkreditoren.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
            // Sorts all creditors numerically by KONTO. This is reached only when no dialog or
            // error answer ended the loop early.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy((Personenkonto k) => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Reads the general ledger accounts list into ListeStammSachkonten and
        /// ListeStammUnterkonten. Each row is mapped with Konverter_Konto_Sachkonten. A dotted
        /// result is split into a main account and a sub-account. Numbers are widened, and accounts
        /// above the general ledger range are dropped. Both lists are sorted numerically at the
        /// end.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var stammsachkonten = new Sachkonto();
                var stammunterkonto = new Unterkonto();
                try
                {
                    stammsachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammsachkonten.AltKonto = ListData[0].Replace("\"", string.Empty);
                    if (double.TryParse(stammsachkonten.AltKonto, out double Int42))
                    {
                        stammsachkonten.AltKonto = Int42.ToString();
                    }

                    // An unmapped account is handled as for person accounts, but the rejection
                    // goes to the general ledger hint list.
                    stammsachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsachkonten.AltKonto, faktoren.KrWechselAktiv);
                    if (!double.TryParse(stammsachkonten.KONTO, out Int42))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            stammsachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammsachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }

                    stammsachkonten.KURZBEZ = ListData[1].Replace("\"", string.Empty);
                    // Accounts whose name contains "NICHT VERWENDEN" (case-sensitive) are left
                    // out. The rejection check above runs first, so an unmapped account is still
                    // reported even if it carries this name.
                    if (stammsachkonten.KURZBEZ.Contains("NICHT VERWENDEN"))
                    {
                        continue;
                    }

                    stammsachkonten.BEZEICHNUNG = ListData[1].Replace("\"", string.Empty);
                    // A converted number with a dot, such as "1200.5", yields main account "1200"
                    // and sub-account "5". The sub-account keeps the description, and the main
                    // account's names are cleared.
                    string[] sALLE_UKonto = stammsachkonten.KONTO.Split('.');
                    if (sALLE_UKonto.Length > 1)
                    {
                        stammsachkonten.KONTO = sALLE_UKonto[0];
                        stammunterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sALLE_UKonto[1], stammsachkonten.BEZEICHNUNG, sALLE_UKonto[0]);
                        stammsachkonten.KURZBEZ = "";
                        stammsachkonten.BEZEICHNUNG = "";
                    }

                    // Widening runs only on a numeric KONTO. A number that still does not parse
                    // makes the Int64 conversion below throw into the catch.
                    if (double.TryParse(stammsachkonten.KONTO, out Int42))
                    {
                        stammsachkonten.Sachkonto_Nummern_Erweitern(stammsachkonten, faktoren);
                    }

                    // Accounts above the upper limit of the general ledger range are dropped
                    // without notice. There is no lower limit.
                    if (Convert.ToInt64(stammsachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        continue;
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammsachkonten);
                    // Only an Unterkonto whose SATZARTUKTO is "UK" is stored; the sub-account step
                    // above is the only place here that fills it.
                    if (stammunterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammunterkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (stammsachkonten.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
            // Both lists are sorted numerically by KONTO, and the sub-account list by its own
            // KONTO.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy((Sachkonto k) => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy((Unterkonto k) => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each row of the general ledger posting file into one Buchung against the clearing
        /// account. Skipped accounts and zero amounts are left out, and unmappable accounts go to
        /// the hint list. Rows that touch one of the three carry-forward accounts get key "7" and
        /// carry their amount as BetragSaldovortrag; all others get key "4".
        /// </summary>
        private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var buchung = new Buchung();
                var ukonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 0 is the account. The layout used below puts the date in column 3,
                    // the document number in 4, the text in 5, debit in 6 and credit in 7.
                    buchung.AltKonto = ListData[0].Replace("\"", string.Empty);
                    if (double.TryParse(buchung.AltKonto, out double Int42))
                    {
                        buchung.AltKonto = Int42.ToString();
                    }

                    bool SkipKonto = false;
                    // Numeric accounts are passed to SkipKonto_Check in integer form. A value with
                    // a fraction makes Convert.ToInt64 throw, which sends the row to the catch.
                    if (double.TryParse(buchung.AltKonto, out Int42))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipKonto)
                    {
                        continue;
                    }

                    // The target account comes from the Buchung itself, after AltKonto has been
                    // set. If it sets Abgelehnt, the row is only reported in the hint list.
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, ukonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // The document date doubles as the posting date. WjMonat and the calendar
                    // month and year are all derived from it, so an unparseable date sends the row
                    // to the catch.
                    buchung.BELEGDATUM = ListData[3].Replace("\"", string.Empty);
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = ListData[4].Replace("\"", string.Empty);
                    // Semicolons in the text are replaced with "-", so the text carries none.
                    buchung.BUCHUNGSTEXT = ListData[5].Replace("\"", string.Empty).Replace(";","-");
                    // An empty amount cell counts as 0. Any other text must convert to a double,
                    // or the row fails.
                    if (string.IsNullOrEmpty(ListData[6].Replace("\"", string.Empty)))
                    {
                        buchung.BetragSoll = 0.0;
                    }
                    else
                    {
                        buchung.BetragSoll = Convert.ToDouble(ListData[6].Replace("\"", string.Empty));
                    }

                    if (string.IsNullOrEmpty(ListData[7].Replace("\"", string.Empty)))
                    {
                        buchung.BetragHaben = 0.0;
                    }
                    else
                    {
                        buchung.BetragHaben = Convert.ToDouble(ListData[7].Replace("\"", string.Empty));
                    }

                    // Net amount, debit minus credit, rounded to cents. Debit 100 and credit 40
                    // give 60; debit 0 and credit 25.5 give -25.5. A net of 0 drops the row.
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                    if (buchung.BETRAG == 0.0)
                    {
                        continue;
                    }

                    // The offset account is always the clearing account, so the carry-forward
                    // checks below can only match through GEGENKONTO if the clearing account
                    // itself is one of them.
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    buchung.BUCHUNGSSL = "4";
                    // KONTO and GEGENKONTO are compared as Int32, so a number above Int32.MaxValue
                    // throws into the catch. The first matching carry-forward account decides; all
                    // three branches set the same values.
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
                    if (buchung.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
        }

        /// <summary>
        /// Same flow as BuchungenSachkonten for the debtor posting file. It uses a shifted column
        /// layout and the person-account variant of account lookup.
        /// </summary>
        private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var buchung = new Buchung();
                var ukonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Rows without an account in column 3 are skipped before any conversion. The
                    // rest of the layout is the date in 5, document number 6, text 7, debit 8 and
                    // credit 9.
                    if (string.IsNullOrEmpty(ListData[3].Replace("\"", string.Empty)))
                    {
                        continue;
                    }

                    buchung.AltKonto = ListData[3].Replace("\"", string.Empty);
                    if (double.TryParse(buchung.AltKonto, out double Int42))
                    {
                        buchung.AltKonto = Int42.ToString();
                    }

                    bool SkipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out Int42))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipKonto)
                    {
                        continue;
                    }

                    // The person-account lookup replaces the general ledger lookup, and rejection
                    // is reported the same way.
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, ukonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // Date, posting month, amount, zero check and posting key follow the same
                    // rules as for general ledger postings, read from columns 5 to 9.
                    buchung.BELEGDATUM = ListData[5].Replace("\"", string.Empty);
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = ListData[6].Replace("\"", string.Empty);
                    buchung.BUCHUNGSTEXT = ListData[7].Replace("\"", string.Empty).Replace(";", "-");
                    if (string.IsNullOrEmpty(ListData[8].Replace("\"", string.Empty)))
                    {
                        buchung.BetragSoll = 0.0;
                    }
                    else
                    {
                        buchung.BetragSoll = Convert.ToDouble(ListData[8].Replace("\"", string.Empty));
                    }

                    if (string.IsNullOrEmpty(ListData[9].Replace("\"", string.Empty)))
                    {
                        buchung.BetragHaben = 0.0;
                    }
                    else
                    {
                        buchung.BetragHaben = Convert.ToDouble(ListData[9].Replace("\"", string.Empty));
                    }

                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                    if (buchung.BETRAG == 0.0)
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
                    if (buchung.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
        }

        /// <summary>
        /// Creditor posting file, read with the same column layout and rules as BuchungenDebitoren.
        /// </summary>
        private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var buchung = new Buchung();
                var ukonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    if (string.IsNullOrEmpty(ListData[3].Replace("\"", string.Empty)))
                    {
                        continue;
                    }

                    buchung.AltKonto = ListData[3].Replace("\"", string.Empty);
                    if (double.TryParse(buchung.AltKonto, out double Int42))
                    {
                        buchung.AltKonto = Int42.ToString();
                    }

                    bool SkipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out Int42))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipKonto)
                    {
                        continue;
                    }

                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, ukonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.BELEGDATUM = ListData[5].Replace("\"", string.Empty);
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = ListData[6].Replace("\"", string.Empty);
                    buchung.BUCHUNGSTEXT = ListData[7].Replace("\"", string.Empty).Replace(";", "-");
                    if (string.IsNullOrEmpty(ListData[8].Replace("\"", string.Empty)))
                    {
                        buchung.BetragSoll = 0.0;
                    }
                    else
                    {
                        buchung.BetragSoll = Convert.ToDouble(ListData[8].Replace("\"", string.Empty));
                    }

                    if (string.IsNullOrEmpty(ListData[9].Replace("\"", string.Empty)))
                    {
                        buchung.BetragHaben = 0.0;
                    }
                    else
                    {
                        buchung.BetragHaben = Convert.ToDouble(ListData[9].Replace("\"", string.Empty));
                    }

                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                    if (buchung.BETRAG == 0.0)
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
                    if (buchung.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
        }

        /// <summary>
        /// Used instead of the detailed posting files when Aufbereitung_Buchungssatz is 1. For each
        /// balance row in the fiscal years, it adds one posting for a non-zero debit movement and
        /// one negated posting for a non-zero credit movement, both against the clearing account.
        /// Example: debit 500 and credit 200 give two postings, +500 and -200.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Zeile = 0;
            foreach (string[] ListData in PreparedData.Skip(1))
            {
                Zeile += 1;
                var saldo = new Saldo();
                var buchung = new Buchung();
                var ukonto = new Unterkonto();
                // Stays 0, so every generated posting gets posting circle 0.
                int buchungskreis = 0;
                string sAufbereiteterKonto = string.Empty;
                string sNeukonto = string.Empty;
                string sUkonto = string.Empty;
                try
                {
                    buchung.AltKonto = ListData[0].Replace("\"", string.Empty);
                    if (double.TryParse(buchung.AltKonto, out double Int42))
                    {
                      buchung.AltKonto = Int42.ToString();
                    }

                    bool SkipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out Int42))
                    {
                      SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                      SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipKonto)
                    {
                      continue;
                    }

                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, ukonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // The mapped numbers are kept in locals because the Buchung object is replaced
                    // for each generated posting below.
                    sAufbereiteterKonto = buchung.AltKonto;
                    sNeukonto = buchung.KONTO;
                    sUkonto = buchung.UKONTO_KONTO;
                    // Rows whose mapped account is one of the three carry-forward accounts produce
                    // no postings here.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }


                    saldo.DatumGebuchtHoechst = ListData[2].Replace("\"", string.Empty);
                    string sWj_EndeJahr = System.DateTime.Parse(faktoren.Wj_Ende).Year.ToString();
                    string sWj_BeginnJahr = System.DateTime.Parse(faktoren.Wj_Beginn).Year.ToString();
                    // Same year filter as in Saldenliste: column 2 must be dated within the fiscal
                    // year's begin and end years.
                    if (Convert.ToInt64(System.DateTime.Parse(saldo.DatumGebuchtHoechst).Year) < Convert.ToInt64(sWj_BeginnJahr))
                    {
                      continue;
                    }
                    else if (Convert.ToInt64(System.DateTime.Parse(saldo.DatumGebuchtHoechst).Year) > Convert.ToInt64(sWj_EndeJahr))
                    {
                      continue;
                    }

                    // Column 5 is the debit movement. Unlike the posting files, an empty cell is
                    // not treated as 0 here; it throws into the catch.
                    saldo.JvkzSoll = Convert.ToDouble(ListData[5].Replace("\"", string.Empty));
                    if (saldo.JvkzSoll != 0.0)
                    {
                        buchung = new Buchung();
                        ukonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = sAufbereiteterKonto;
                        buchung.KONTO = sNeukonto;
                        buchung.UKONTO_KONTO = sUkonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = saldo.JvkzSoll;

                        // The month comes from Saldo_LetzterMonat_WjMonat, which is given the new
                        // object's WjMonat as it stands. The posting and document dates are the
                        // date faktoren.BuchungsMonat returns for that month.
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // The document number combines the account and the month, for example
                        // "1200_12".
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // Column 6 is the credit movement. It is posted with a negative sign, so both
                    // postings follow the debit-minus-credit rule of the detail readers.
                    saldo.JvkZHaben = Convert.ToDouble(ListData[6].Replace("\"", string.Empty));
                    if (saldo.JvkZHaben!= 0.0)
                    {
                        buchung = new Buchung();
                        ukonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = sAufbereiteterKonto;
                        buchung.KONTO = sNeukonto;
                        buchung.UKONTO_KONTO = sUkonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = saldo.JvkZHaben* -1.0;

                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            PreparedData.Clear();
        }

        /// <summary>
        /// Reads the balance list into the debtor, creditor and general ledger balance lists. Every
        /// row is dated at the fiscal-year end with the clearing account as its offset. Rows
        /// outside the fiscal years are skipped. Each row is classified by its old account number
        /// against the configured ranges.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {  
                List<string[]> PreparedData = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

                int Zeile = 0;
                foreach (string[] ListData in PreparedData.Skip(1))
                {
                    Zeile += 1;
                    var saldo = new Saldo();
                    try
                    {
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        saldo.AltKonto = ListData[0].Replace("\"", string.Empty);
                        // Unlike the other readers, the old number must be an integer. "0400"
                        // becomes "400", while any other text throws into the catch.
                        saldo.AltKonto = Convert.ToInt64(saldo.AltKonto).ToString();
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                        // A dotted converted number keeps only its main part. No sub-account is
                        // created from the balance list.
                        string[] sALLE_UKonto = saldo.KONTO.Split('.');
                        if (sALLE_UKonto.Length > 1)
                        {
                            saldo.KONTO = sALLE_UKonto[0];
                        }

                        // Widening the new number also gets the old one and faktoren. A KONTO that
                        // is not an integer throws here.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        saldo.BEZEICHNUNG = ListData[1].Replace("\"", string.Empty);
                        saldo.DatumGebuchtHoechst = ListData[2].Replace("\"", string.Empty);
                        // The year filter keeps a row only if the year of its latest posting date
                        // is at least the fiscal year's begin year and at most its end year. When
                        // begin and end fall in the same calendar year, only rows dated in that
                        // year pass.
                        string sWj_EndeJahr = System.DateTime.Parse(faktoren.Wj_Ende).Year.ToString();
                        string sWj_BeginnJahr = System.DateTime.Parse(faktoren.Wj_Beginn).Year.ToString();
                        if (Convert.ToInt64(System.DateTime.Parse(saldo.DatumGebuchtHoechst).Year) < Convert.ToInt64(sWj_BeginnJahr))
                        {
                            continue;
                        }
                        else if (Convert.ToInt64(System.DateTime.Parse(saldo.DatumGebuchtHoechst).Year) > Convert.ToInt64(sWj_EndeJahr))
                        {
                            continue;
                        }

                        saldo.JvkzSoll = Convert.ToDouble(ListData[5].Replace("\"", string.Empty));
                        saldo.JvkZHaben = Convert.ToDouble(ListData[6].Replace("\"", string.Empty));
                        // Columns 5 and 6 are the movement, passed both to the fields and to
                        // SaldoLetzterMonat. Columns 7 and 8 are the year balances. None of them
                        // may be empty.
                        saldo.SaldoLetzterMonat(Convert.ToDouble(ListData[5].Replace("\"", string.Empty)), Convert.ToDouble(ListData[6].Replace("\"", string.Empty)), faktoren);
                        saldo.SaldoJahrSoll = Convert.ToDouble(ListData[7].Replace("\"", string.Empty));
                        saldo.SaldoJahrHaben = Convert.ToDouble(ListData[8].Replace("\"", string.Empty));
                        // Year movement is debit minus credit, rounded to cents; 1200.50 and
                        // 200.25 give 1000.25.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        // Classification uses the old number times Multiplikator_Sachkonten, not
                        // the converted KONTO. With multiplier 1, debtors from 10000, general
                        // ledger up to 9999 and creditors from 70000: 4400 → "S", 12000 → "D",
                        // 70001 → "k". A value not below the debtor start and not inside the
                        // debtor window also lands in the creditor list.
                        if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            saldo.TypKonto = "S";
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                        }
                        else if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            saldo.TypKonto = "D";
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                        }
                        else
                        {
                            saldo.TypKonto = "k";
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                        }
                    }
                    catch (Exception ex)
                    {
                        // As in the other readers, "OK" skips the failing row; any other answer
                        // abandons the rest of the balance list.
                        if (saldo.ErrorResult(ex, Zeile).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }

                PreparedData.Clear();
        }
        #endregion
    }

}
