/*
 * Detects a ledger export by its file names, reads the client's fiscal-year master data from it,
 * and converts its semicolon-separated CSV files into general ledger accounts, sub-accounts,
 * customer and supplier accounts, opening balances and postings. MandantenstammAusWirtschaftsjahr
 * fills one Parameter.Mandantenstamm from the parameter file, then derives account-number lengths
 * and chart parameters from the account, customer and supplier files. DatenEinlesen picks one file
 * per kind under faktoren.Path_Import and hands each to a private reader. Each reader appends to
 * lists on the ThirdPartyProvidersImport instance, and rejected accounts go to static hint lists
 * on that type. Every file is read with the encoding property.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Besides encoding and three settable flags, the class keeps no state; every method works on
    /// locals and on the objects passed in. Per-run results therefore live in the
    /// ThirdPartyProvidersImport, Kontenrahmen and Mandantenstamm arguments, not here.
    /// </summary>
    public class Oracle : IThirdPartyProvider
    {
        /// <summary>
        /// The value is fixed. It fits how the posting readers below work: each source row is
        /// booked on its own account against faktoren.Neu_Skr_VerrechnungsKonto, so the other side
        /// of every transaction collects on that clearing account. Opening balances are the
        /// exception and use the opening-balance account.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";
        public bool Automatically { get; set; } = false;
        public bool cbx_Aufbereitung_Enabled { get; set; } = false;
        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        /// <summary>
        /// These are constant answers to the interface. The Enabled/Checked pairs are true for
        /// Buchungen, Debitoren, Finanzbuchhaltung, Kreditoren and Sachkonten, Mandant is checked
        /// but not enabled, and Anlagenbuchhaltung, OpListen and SaldenListen are false on both.
        /// Changing a value here does not change which files DatenEinlesen reads, because that
        /// depends on the Chk_ flags in faktoren.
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
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;
        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => true;
        public bool skipKonten_Standard => false;
        /// <summary>
        /// Prefix handling is off and both prefix values are 0, so the caller gets no prefix to put
        /// before or in place of customer and supplier numbers.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// No ToString override is shown, so object.ToString returns the full type name,
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders." followed by the class name.
        /// Callers use Split('.').Last() to reduce it to the bare class name.
        /// </summary>
        public string NameDerKlasse => ToString();
        /// <summary>
        /// Returns true when, among the given paths, one file name contains each of the three
        /// marker strings. One name that contains several markers sets several flags at once. An
        /// empty sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The markers are lowercase because each file name is lowercased before Contains, so
            // "Parameter.CSV" and "INDEX.XML" match as well.
            string search1 = "parameter.csv";
            string search2 = "clx_job";
            string search3 = "index.xml";
            bool Result1 = false;
            bool Result2 = false;
            bool Result3 = false;
            // The loop runs over every path without stopping early. The order of the files does
            // not matter, and any path FileInfo rejects throws to the caller.
            foreach (string item in FremdanbieterInfos)
            {
                FileInfo autofible = new FileInfo(item);
                if (autofible.Name.ToLower().Contains(search1))
                {
                    Result1 = true;
                }
                if (autofible.Name.ToLower().Contains(search2))
                {
                    Result2 = true;
                }
                if (autofible.Name.ToLower().Contains(search3))
                {
                    Result3 = true;
                }
            }
            // All three markers must have been seen. Two out of three is not enough.
            return (Result1 && Result2 && Result3);
        }
        /// <summary>
        /// Builds a new one-element list on every call. The single name in it is what SetControls
        /// compares against.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "Oracle" };
        }
        /// <summary>
        /// The == comparison is ordinal and case-sensitive, so a provider name that differs only in
        /// case returns false. The break stops at the first match.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Found = false;
            EmbeddedProvider();
            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Found = true;
                    break;
                }
            }
            return Found;
        }
        /// <summary>
        /// Builds one Parameter.Mandantenstamm for the fiscal year found under PathZeitraum and
        /// returns it wrapped in a list. Every return statement hands back exactly one element, and
        /// Result plus an empty or filled Mandantennummer tell the caller how detection went.
        /// ErkennungArt "manuell" runs the analyse check first; any other value sets Result to true
        /// and goes straight to reading. After reading, number lengths, chart parameters and saved
        /// client data from dtb_mandant2.csv are merged into the same object.
        /// </summary>
        public List<Parameter.Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Parameter.Faktoren faktoren)
        {
            Parameter.Analyse analyse = new Parameter.Analyse();
            List<Parameter.Mandantenstamm> Mandantenstamms = new List<Parameter.Mandantenstamm>();
            FileInfo fileInfo;
            string filePath;
            List<string> linesCsvSachkonto = new List<string>();
            List<string> ListinesMS = new List<string>();
            List<string> Lines = new List<string>();
            // These lists collect the digit counts of customer and supplier numbers. Which list
            // gets which length is decided in the two reading blocks further down, and all three
            // are passed to Personen_Laengen together.
            List<int> AnzahlPersonenkonten = new List<int>();
            List<int> AnzahlSachkonten = new List<int>();
            List<int> SkrParamterVierDebitoren = new List<int>();
            Parameter.Mandantenstamm Mandantenstamm = new Parameter.Mandantenstamm();
            // In manual mode the analyse check receives Mandantenstamm, and the test below reads
            // Mandantenstamm.Result after that call. In automatic mode Result is set to true here
            // so the reading branch runs.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
            }
            else
            {
                Mandantenstamm.Result = true;
            }
            // A failed detection returns early with an empty Mandantennummer only when ErrorResult
            // reads "OK". Any other answer skips the whole reading branch and falls through to the
            // tail, which still adds the mostly empty Mandantenstamm and checks for
            // dtb_mandant2.csv.
            if (!Mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Mandantenstamms.Add(Mandantenstamm);
                    return Mandantenstamms;
                }
            }
            else
            {
                List<string> IndexFile = new List<string>();
                // Finding two or more files ending in index.xml anywhere below PathZeitraum counts
                // as an error. Error_AnzahlJahre_Result gets the count and the bare class name,
                // then Result is set to false and the method returns before any CSV is read. Zero
                // or one index file passes.
                IndexFile = Directory.EnumerateFiles(PathZeitraum, "*" + "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                if (IndexFile.Count > 1)
                {
                    string result4 = Mandantenstamm.Error_AnzahlJahre_Result(IndexFile.Count, NameDerKlasse.Split('.').Last()).ToString();
                    IndexFile.Clear();
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Mandantenstamm.Result = false;
                    Mandantenstamms.Add(Mandantenstamm);
                    return Mandantenstamms;
                }
                try
                {
                    // Every file ending in parameter.csv below PathZeitraum is read. Each data row
                    // overwrites the same fields, so the last row of the last file enumerated
                    // decides the outcome. A file that has only a header row leaves the fields as
                    // they were.
                    var paths = Directory.EnumerateFiles(PathZeitraum, "*" + "Parameter.csv".ToLower(), SearchOption.AllDirectories);
                    foreach (string path in paths)
                    {
                        fileInfo = new FileInfo(path);
                        string filename = fileInfo.Name.ToLower();
                        filePath = fileInfo.FullName;
                        try
                        {
                            linesCsvSachkonto = File.ReadAllLines(filePath, encoding).ToList();
                            // Index 0 is the header row and is skipped.
                            for (int i = 1; i < linesCsvSachkonto.Count; i++)
                            {
                                string[] cols = linesCsvSachkonto[i].Split(';');
                                // Column 9 holds the client name, with quotes removed and trailing
                                // blanks trimmed. The same text also becomes Name1.
                                Mandantenstamm.Kurzbezeichnung = cols[9].Replace("\"", "").TrimEnd();
                                Mandantenstamm.Name1 = Mandantenstamm.Kurzbezeichnung;
                                // The start date in column 10 is read by position. Characters 0 to
                                // 3 give the year, the two characters at index 6 give the month,
                                // and the day is fixed at 01. With year 2023 and month 04 this
                                // yields WjBeginn "01.04.2023". A value shorter than eight
                                // characters throws and is reported by the catch below.
                                Mandantenstamm.WjBeginnMonat = cols[10].Replace("\"", "").Substring(6, 2);
                                Mandantenstamm.WjBeginnJahr = cols[10].Replace("\"", "").Substring(0, 4);
                                Mandantenstamm.WjBeginnTag = "01";
                                Mandantenstamm.Jahr = Mandantenstamm.WjBeginnJahr;
                                Mandantenstamm.WjBeginn = Mandantenstamm.WjBeginnTag + "." + Mandantenstamm.WjBeginnMonat + "." + Mandantenstamm.WjBeginnJahr;
                                // WJ-Ende
                                Mandantenstamm.WjEndeMonat = cols[11].Replace("\"", "").Substring(6, 2);
                                // The end date in column 11 uses the same positions, and its day
                                // is the last day of that month. Month 02 of 2024 gives 29 and
                                // WjEnde "29.02.2024"; month 12 of 2023 gives "31.12.2023". A
                                // non-numeric year or month throws in Convert.ToInt32.
                                Mandantenstamm.WjEndeJahr = cols[11].Replace("\"", "").Substring(0, 4);
                                Mandantenstamm.WjEndeTag = System.DateTime.DaysInMonth(Convert.ToInt32(Mandantenstamm.WjEndeJahr), Convert.ToInt32(Mandantenstamm.WjEndeMonat)).ToString();
                                Mandantenstamm.WjEnde = Mandantenstamm.WjEndeTag + "." + Mandantenstamm.WjEndeMonat + "." + Mandantenstamm.WjEndeJahr;
                                // PathOriginalFibu is the folder of the parameter file just read,
                                // and Provider is the bare class name. Result is set to true once
                                // per successful row.
                                Mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                                Mandantenstamm.Result = true;
                                Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failing file is reported in a message box, and the loop continues
                            // with the next parameter file. Fields set before the exception keep
                            // their values.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // This catch covers failures while enumerating PathZeitraum itself. After the
                    // message the method goes on with the chart parameters.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                try
                {
                    List<string> ListCashInHand = new List<string>();
                    List<string> linesSachkontenStam = new List<string>();
                    string SkrParameterEins = string.Empty;
                    string SkrParameterZwei = string.Empty;
                    string SkrParameterDrei = string.Empty;
                    string SkrParameterVier = string.Empty;
                    string SkrParameterFünf = string.Empty;
                    string NeuSkrParameterSechs = string.Empty;
                    string SkrParameterSieben = string.Empty;

                    // The natural-account-values file supplies two chart parameters. Only the
                    // first file found is read. When there is none, SkrParameter is not called and
                    // Mandantenstamm keeps whatever it had.
                    ListCashInHand = Directory.EnumerateFiles(PathZeitraum, "*" + "_naturalaccountvalues.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (ListCashInHand.Count > 0)
                    {
                        linesSachkontenStam = File.ReadAllLines(ListCashInHand[0], encoding).ToList();
                        for (int i = 1; i < linesSachkontenStam.Count; i++)
                        {
                            // Column 1 is compared case-insensitively by prefix, and the first row
                            // that starts with "cash-in-hand" supplies its column-0 number. The
                            // Int64 round trip drops leading zeros, so "00101" becomes "101". A
                            // non-numeric number throws, and the empty catch below then abandons
                            // the whole block, including the SkrParameter call.
                            if (linesSachkontenStam[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("cash-in-hand"))
                            {
                                SkrParameterEins = linesSachkontenStam[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                SkrParameterEins = Convert.ToString(Convert.ToInt64(SkrParameterEins));
                                break;
                            }
                        }
                        // This is a second pass over the same rows with the prefix "computer
                        // software". It is independent of the first search, so either number can
                        // be found while the other stays empty.
                        for (int i = 1; i < linesSachkontenStam.Count; i++)
                        {
                            if (linesSachkontenStam[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("computer software"))
                            {
                                SkrParameterFünf = linesSachkontenStam[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                SkrParameterFünf = Convert.ToString(Convert.ToInt64(SkrParameterFünf));
                                break;
                            }
                        }
                        // Only the cash-in-hand and software numbers are filled here; the other
                        // five arguments stay empty strings. SkrParameterEins goes in the fourth
                        // position and SkrParameterFünf in the fifth, so keep this order when
                        // filling more values.
                        Mandantenstamm.SkrParameter(Mandantenstamm, SkrParameterZwei, SkrParameterDrei, SkrParameterVier, SkrParameterEins, SkrParameterFünf, NeuSkrParameterSechs, SkrParameterSieben);
                    }
                    ListCashInHand.Clear();
                    linesSachkontenStam.Clear();
                }
                catch (Exception ex)
                {
                }
                {
                    try
                    {
                        // Only the first customer file found is read, and its header row is
                        // skipped. Each number is normalised through double, so "00012345" counts
                        // as 5 digits, and its length goes into both AnzahlPersonenkonten and
                        // AnzahlSachkonten. A number that does not parse keeps its raw length.
                        ListinesMS = Directory.EnumerateFiles(PathZeitraum, "*" + "_customersmasterdata.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        if (ListinesMS.Count > 0)
                        {
                            Lines = File.ReadAllLines(ListinesMS[0], encoding).ToList();
                            AnzahlPersonenkonten = new List<int>();
                            for (int i = 1; i < Lines.Count; i++)
                            {
                                string vonPK4 = Lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                double d;
                                if (double.TryParse(vonPK4, out d))
                                {
                                    vonPK4 = d.ToString();
                                }
                                AnzahlPersonenkonten.Add(vonPK4.Length);
                                AnzahlSachkonten.Add(vonPK4.Length);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                    try
                    {
                        // Supplier number lengths also go into AnzahlPersonenkonten, so that list
                        // ends up holding customers and suppliers together. Supplier lengths alone
                        // go into SkrParamterVierDebitoren. The normalisation works the same as
                        // for customers.
                        ListinesMS = Directory.EnumerateFiles(PathZeitraum, "*" + "_suppliermasterdata.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        if (ListinesMS.Count > 0)
                        {
                            Lines = new List<string>();
                            Lines = File.ReadAllLines(ListinesMS[0], encoding).ToList();
                            for (int i = 1; i < Lines.Count; i++)
                            {
                                string vonPK4 = Lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                double d;
                                if (double.TryParse(vonPK4, out d))
                                {
                                    vonPK4 = d.ToString();
                                }
                                AnzahlPersonenkonten.Add(vonPK4.Length);
                                SkrParamterVierDebitoren.Add(vonPK4.Length);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                    // The three lists go in as customer lengths, supplier lengths, then the
                    // combined list. The outcome is read back through Mandantenstamm.Result and
                    // the Laenge properties right after. Empty lists are passed as they are when
                    // neither file exists.
                    Mandantenstamm.Personen_Laengen(Mandantenstamm, AnzahlSachkonten, SkrParamterVierDebitoren, AnzahlPersonenkonten);
                    // A false Result at this point returns with an empty Mandantennummer, the same
                    // way the early detection failure does.
                    if (!Mandantenstamm.Result)
                    {
                        Mandantenstamm.Mandantennummer = string.Empty;
                        Mandantenstamms.Add(Mandantenstamm);
                        return Mandantenstamms;
                    }
                    // A person-account length that is set is marked as derived rather than
                    // entered. The same marking is repeated in the tail for paths that skipped
                    // this block.
                    if (!string.IsNullOrEmpty(Mandantenstamm.LaengePersonenkonten))
                    {
                        Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }
                }
            }
            // The tail runs after a successful read and also after a failed detection whose
            // ErrorResult did not read "OK". In the second case the Laenge properties are checked
            // on a Mandantenstamm that went through no reading at all.
            ListinesMS.Clear();
            Lines.Clear();
            AnzahlPersonenkonten.Clear();
            // Art_Laenge_Sachkonten becomes "ermittelt" only when LaengeSachkonten holds text. An
            // empty length leaves that marker untouched.
            if (!string.IsNullOrEmpty(Mandantenstamm.LaengeSachkonten))
            {
                Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (!string.IsNullOrEmpty(Mandantenstamm.LaengePersonenkonten))
            {
                Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }
            // The saved client file must be named dtb_mandant2.csv, with no wildcard. When any
            // copy exists below PathZeitraum, MandantenstammGespeichert gets every match together
            // with the Mandantenstamm. The values derived above are already in place when it runs.
            List<string> files = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (files.Count > 0)
            {
                Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, files);
            }
            Mandantenstamms.Add(Mandantenstamm);
            return Mandantenstamms;
        }
        /// <summary>
        /// Walks every CSV below faktoren.Path_Import, assigns each file to one of nine kinds by a
        /// marker in its name, and then calls the readers in a fixed order. Master data comes
        /// first, then opening balances, then the five posting files. The payables and receivables
        /// files are each read twice. A kind whose checkbox in faktoren is off, or whose file is
        /// missing, leaves its path empty, and its reader is skipped.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fileInfo;
            string Path_Sachkonto = string.Empty;
            string Path_Debitors = string.Empty;
            string Path_Kreditors = string.Empty;
            string Path_SV = string.Empty;
            string Path_Anlagenbuchhaltung = string.Empty;
            string Path_Finanzbuchhaltung = string.Empty;
            string Path_Finanzbuchhaltung_Liquiditaet = string.Empty;
            string Path_Fremdbuchungen_Sachkonten = string.Empty;
            string Path_Fremdbuchungen_Kreditoren = string.Empty;
            string Path_Fremdbuchungen_Debitoren = string.Empty;

            // The markers are matched with case-sensitive Contains, so "_customersmasterdata" in
            // lower case is not picked up here, although the case-insensitive search in
            // MandantenstammAusWirtschaftsjahr finds it. When several files carry the same marker,
            // the last one enumerated wins.
            var paths = Directory.EnumerateFiles(faktoren.Path_Import, "*" + ".csv", SearchOption.AllDirectories);
            foreach (string path in paths)
            {
                fileInfo = new FileInfo(path);
                string file = fileInfo.Name;
                // Each branch ends with continue, so a name that contains two markers is assigned
                // only to the first one in this sequence.
                if (file.Contains("_CustomersMasterData"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        Path_Debitors = fileInfo.FullName;
                    }
                    continue;
                }
                if (file.Contains("_SupplierMasterData"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        Path_Kreditors = fileInfo.FullName;
                    }
                    continue;
                }
                if (file.Contains("_NaturalAccountValues"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        Path_Sachkonto = fileInfo.FullName;
                    }
                    continue;
                }
                // Opening balances, fixed assets, payables, general ledger entries, tax entries
                // and receivables all depend on Chk_Buchungen alone.
                if (file.Contains("_AccountsOpeningBalances"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_SV = fileInfo.FullName;
                    }
                    continue;
                }
                if (file.Contains("_FixedAssetsAccounting"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Anlagenbuchhaltung = fileInfo.FullName;
                    }
                    continue;
                }
                // The payables file feeds two readers. BuchungenSachkonten2 posts the account in
                // column 0, and BuchungenKreditoren posts the account in column 24 with the sign
                // reversed.
                if (file.Contains("_PayablesAccounting"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Fremdbuchungen_Kreditoren = fileInfo.FullName;
                    }
                    continue;
                }
                if (file.Contains("_GeneralLedgerAccountingEntries"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Finanzbuchhaltung = fileInfo.FullName;
                    }
                    continue;
                }
                if (file.Contains("_TaxAccountingEntries"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Finanzbuchhaltung_Liquiditaet = fileInfo.FullName;
                    }
                    continue;
                }
                // The receivables file also feeds two readers. BuchungenSachkonten5 posts the
                // account in column 0, and BuchungenDebitoren posts the account in column 24.
                if (file.Contains("_ReceivablesAccounting"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Fremdbuchungen_Sachkonten = fileInfo.FullName;
                        Path_Fremdbuchungen_Debitoren = fileInfo.FullName;
                    }
                    continue;
                }
            }
            // Master data is read before any posting. Entries that the customer and supplier
            // readers add to kontenrahmen_Alt.dictSkipkonten therefore already exist when the
            // posting readers call SkipKonto_Check on the same object.
            if (!string.IsNullOrEmpty(Path_Sachkonto))
            {
                Sachkonten(Path_Sachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Debitors))
            {
                Debitoren(Path_Debitors, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Kreditors))
            {
                Kreditoren(Path_Kreditors, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Opening balances are appended to ListeBuchung before all other postings. None of the
            // posting readers sorts the list, so it keeps this file order and, within each file,
            // the row order.
            if (!string.IsNullOrEmpty(Path_SV))
            {
                BuchungenSV_Sachkonten(Path_SV, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Anlagenbuchhaltung))
            {
                BuchungenSachkonten(Path_Anlagenbuchhaltung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Fremdbuchungen_Kreditoren))
            {
                BuchungenSachkonten2(Path_Fremdbuchungen_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Finanzbuchhaltung))
            {
                BuchungenSachkonten3(Path_Finanzbuchhaltung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Finanzbuchhaltung_Liquiditaet))
            {
                BuchungenSachkonten4(Path_Finanzbuchhaltung_Liquiditaet, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Fremdbuchungen_Sachkonten))
            {
                BuchungenSachkonten5(Path_Fremdbuchungen_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Fremdbuchungen_Debitoren))
            {
                BuchungenDebitoren(Path_Fremdbuchungen_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_Fremdbuchungen_Kreditoren))
            {
                BuchungenKreditoren(Path_Fremdbuchungen_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Turns customer master rows into Personenkonto entries on ListeStammDebitoren. Each old
        /// number is normalised, converted to the new chart, scaled, checked against the customer
        /// range and padded, and then name, address, VAT ID and collective account are copied. Rows
        /// the conversion or the range check rejects go to the static hint list instead. The list
        /// is sorted by number at the end.
        /// </summary>
        private void Debitoren(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Skip(1) drops the header row. count numbers the data rows from 1 and is handed to
            // ErrorResult, so a reported row number matches the data row.
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Personenkonto pker = new Parameter.Personenkonto();
                try
                {
                    // Every master record is dated to the fiscal-year start and carries the new
                    // client number.
                    pker.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    pker.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The double round trip drops leading zeros, so "0010005" becomes "10005".
                    // Values that do not parse stay as read.
                    pker.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(pker.AltKonto, out d))
                    {
                        pker.AltKonto = d.ToString();
                    }
                    pker.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(pker.AltKonto, faktoren.KrWechselAktiv);
                    // A converted number that is not numeric is rejected. Without a chart change
                    // it is flagged Abgelehnt and listed for the user; with a chart change active,
                    // the row is dropped without any entry.
                    if (!double.TryParse(pker.KONTO, out d))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            pker.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pker);
                            continue;
                        }
                        continue;
                    }
                    // Scaling happens before the range check. With multiplier 10, KONTO 10005
                    // becomes 100050; a multiplier of 1 or less leaves the number unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        pker.KONTO = Convert.ToString(Convert.ToInt64(pker.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    // The check runs against the new chart's customer bounds, both inclusive. When
                    // Error_Multiplizieren answers OK, the account is listed and the row skipped.
                    // Any other answer returns at once, so later rows are not read and the sort at
                    // the end is not reached.
                    if (Convert.ToInt64(pker.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(pker.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (pker.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pker);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    // Short numbers are padded on the right, not the left. With a target length of
                    // 5, "123" becomes "12300" and "1234" becomes "12340". A shortfall of three or
                    // more digits leaves the number as it is.
                    if (Convert.ToInt64(pker.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(pker.KONTO.Length) == 2)
                        {
                            pker.KONTO = pker.KONTO + "00";
                        }
                        else if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(pker.KONTO.Length) == 1)
                        {
                            pker.KONTO = pker.KONTO + "0";
                        }
                    }

                    // Column 1 is used as both the short and the full name.
                    pker.KURZBEZ = cols[1].Replace("\"", "");
                    pker.BEZEICHNUNG = cols[1].Replace("\"", "");
                    // Postcode, city and street come from columns 4, 5 and 6, and dots are
                    // stripped from postcode and city.
                    pker.PLZ = cols[4].Replace("\"", "").Replace(".", string.Empty);
                    pker.ORT = cols[5].Replace("\"", "").Replace(".", string.Empty);
                    pker.STRASSE = cols[6].Replace("\"", "");
                    // Every "DE" in the country text becomes "D", so "DE" turns into "D".
                    // LandIsoCode keeps the raw value only when it is exactly two characters long.
                    pker.LAND = cols[3].Replace("\"", "").Replace("DE", "D").Replace(".", string.Empty);
                    if (cols[3].Replace("\"", "").Length == 2)
                    {
                        pker.LandIsoCode = cols[3].Replace("\"", "");
                    }
                    // Column 10 holds the VAT ID and column 11 the collective account.
                    pker.USTID = cols[10].Replace("\"", "");
                    pker.VERDICHTKONTO = cols[11].Replace("\"", "");
                    // A non-empty collective account is first registered in
                    // kontenrahmen_Alt.dictSkipkonten under its raw number, once per number and
                    // with value 0, and only then converted. Anything after a dot in the converted
                    // value is dropped, so "1400.01" becomes "1400". A non-empty result goes to
                    // VerdichtungskontoErweitern as an Int64.
                    if (!string.IsNullOrEmpty(pker.VERDICHTKONTO))
                    {
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(pker.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(pker.VERDICHTKONTO, 0);
                        }
                        pker.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(pker.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        string[] split = pker.VERDICHTKONTO.Split('.');
                        if (split.Length > 1)
                        {
                            pker.VERDICHTKONTO = split[0];
                        }
                        if (!string.IsNullOrEmpty(pker.VERDICHTKONTO))
                        {
                            pker.VerdichtungskontoErweitern(Convert.ToInt64(pker.VERDICHTKONTO), faktoren);
                        }
                    }
                    // "D" marks customer accounts; the supplier reader uses "K".
                    pker.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(pker);
                }
                catch (Exception ex)
                {
                    // ErrorResult with the row count decides what happens next. "OK" skips the row
                    // and continues; any other answer stops reading and returns without sorting.
                    if (pker.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
            // The sort converts KONTO to Int64, so it is numeric rather than textual: 900 comes
            // before 10000.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Follows the same steps as Debitoren, but checks against the supplier range and reads the
        /// supplier columns. Country is in column 2, postcode in 3, city in 4, street in 5 and
        /// collective account in 8, and there is no VAT ID. Dots are stripped from the street as
        /// well.
        /// </summary>
        private void Kreditoren(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Personenkonto pker = new Parameter.Personenkonto();
                try
                {
                    pker.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    pker.MANDANT = faktoren.Mandant_Nummer_Neu;
                    pker.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(pker.AltKonto, out d))
                    {
                        pker.AltKonto = d.ToString();
                    }
                    pker.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(pker.AltKonto, faktoren.KrWechselAktiv);
                    if (!double.TryParse(pker.KONTO, out d))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            pker.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pker);
                            continue;
                        }
                        continue;
                    }
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        pker.KONTO = Convert.ToString(Convert.ToInt64(pker.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    // The bounds come from the new chart's supplier range. The answers from
                    // Error_Multiplizieren are handled as on the customer side.
                    if (Convert.ToInt64(pker.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(pker.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (pker.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pker);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    // Right-padding works as for customers: a shortfall of one or two digits gets
                    // "0" or "00" appended.
                    if (Convert.ToInt64(pker.KONTO.Length) < faktoren.Neu_Skr_Laenge_Personenkonten)
                    {
                        if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(pker.KONTO.Length) == 2)
                        {
                            pker.KONTO = pker.KONTO + "00";
                        }
                        else if (faktoren.Neu_Skr_Laenge_Personenkonten - Convert.ToInt64(pker.KONTO.Length) == 1)
                        {
                            pker.KONTO = pker.KONTO + "0";
                        }
                    }

                    pker.KURZBEZ = cols[1].Replace("\"", "");
                    pker.BEZEICHNUNG = cols[1].Replace("\"", "");
                    pker.PLZ = cols[3].Replace("\"", "").Replace(".", string.Empty);
                    pker.ORT = cols[4].Replace("\"", "").Replace(".", string.Empty);
                    pker.STRASSE = cols[5].Replace("\"", "").Replace(".", string.Empty);
                    // Column 2 gets the same "DE" to "D" replacement and the same two-character
                    // ISO check as the customer country.
                    pker.LAND = cols[2].Replace("\"", "").Replace("DE", "D").Replace(".", string.Empty);
                    if (cols[2].Replace("\"", "").Length == 2)
                    {
                        pker.LandIsoCode = cols[2].Replace("\"", "");
                    }
                    // The collective account in column 8 is registered in dictSkipkonten,
                    // converted and trimmed at the dot the same way as for customers.
                    pker.VERDICHTKONTO = cols[8].Replace("\"", "");
                    if (!string.IsNullOrEmpty(pker.VERDICHTKONTO))
                    {
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(pker.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(pker.VERDICHTKONTO, 0);
                        }
                        pker.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(pker.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        string[] split = pker.VERDICHTKONTO.Split('.');
                        if (split.Length > 1)
                        {
                            pker.VERDICHTKONTO = split[0];
                        }
                        if (!string.IsNullOrEmpty(pker.VERDICHTKONTO))
                        {
                            pker.VerdichtungskontoErweitern(Convert.ToInt64(pker.VERDICHTKONTO), faktoren);
                        }
                    }
                    // "K" marks supplier accounts.
                    pker.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(pker);
                }
                catch (Exception ex)
                {
                    if (pker.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
            // ListeStammKreditoren is sorted numerically by Int64 KONTO, like the customer list.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Turns general ledger account rows into Sachkonto entries on ListeStammSachkonten. A
        /// converted number with a dot is split into a main account and a sub-account, and the
        /// sub-account is kept on ListeStammUnterkonten. Rows marked NICHT VERWENDEN and accounts
        /// above the new chart's upper ledger bound are dropped. Both lists are sorted numerically
        /// at the end.
        /// </summary>
        private void Sachkonten(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Sachkonto sk1 = new Parameter.Sachkonto();
                // A fresh Unterkonto is created for every row. It is added to
                // ListeStammUnterkonten only when its SATZARTUKTO reads "UK" after the split
                // below.
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    sk1.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sk1.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sk1.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(sk1.AltKonto, out d))
                    {
                        sk1.AltKonto = d.ToString();
                    }
                    sk1.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk1.AltKonto, faktoren.KrWechselAktiv);
                    // A non-numeric converted number is flagged and listed when no chart change is
                    // active. With a chart change the second test catches the remaining case, and
                    // the row is skipped without an entry.
                    if (!double.TryParse(sk1.KONTO, out d))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sk1.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk1);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }
                    sk1.KURZBEZ = cols[1].Replace("\"", "");
                    // The marker is matched case-sensitively in upper case. Such rows are skipped
                    // before anything is added.
                    if (sk1.KURZBEZ.Contains("NICHT VERWENDEN"))
                    {
                        continue;
                    }
                    sk1.BEZEICHNUNG = cols[1].Replace("\"", "");
                    string[] vonSplit;
                    // A dotted number such as "1200.5" becomes main account "1200" with
                    // sub-account "5". The row's name goes into the Unterkonto call together with
                    // the client number, read as Int64, and the fiscal-year start, and the main
                    // account's names are then cleared.
                    vonSplit = sk1.KONTO.Split('.');
                    if (vonSplit.Length > 1)
                    {
                        sk1.KONTO = vonSplit[0];
                        uk.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, vonSplit[1], sk1.BEZEICHNUNG, vonSplit[0]);
                        sk1.KURZBEZ = "";
                        sk1.BEZEICHNUNG = "";
                    }


                    // Sachkonto_Nummern_Erweitern runs only for numbers that parse. The bound
                    // check after it uses the extended number, and a KONTO that Int64 cannot read
                    // throws into the catch.
                    if (double.TryParse(sk1.KONTO, out d))
                        sk1.Sachkonto_Nummern_Erweitern(sk1, faktoren);
                    
                    // Accounts above Neu_Skr_Bis_Sachkonten are dropped without a hint entry.
                    // Their sub-account is dropped with them, because the Add calls below are
                    // never reached.
                    if (Convert.ToInt64(sk1.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        continue;
                    }
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sk1);
                    if (uk.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                    }
                }
                catch (Exception ex)
                {
                    if (sk1.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
            // Both lists are sorted numerically by Int64 KONTO.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Turns opening-balance rows into postings on ListeBuchung. Each row is booked in fiscal
        /// month 1 with document number "SV", text "Saldovortrag" and key "7", against the ledger
        /// opening-balance account. Rows whose balance comes to zero are dropped.
        /// </summary>
        private void BuchungenSV_Sachkonten(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // As in every posting reader, leading zeros are dropped first so that the skip
                    // check and Ermitteln_Konto see the same form of the number.
                    bu.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    // Numeric numbers are checked in their Int64 text form and anything else as
                    // read. An account on the skip list drops the row before any conversion.
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    // Ermitteln_Konto receives the row's Unterkonto, and Abgelehnt is read right
                    // after the call. A rejected row goes to the static posting hint list instead
                    // of ListeBuchung.
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    // Opening balances are dated to fiscal month 1. BELEGDATUM is the fiscal-year
                    // start, BUCHUNGSDATUMTAG comes from faktoren.BuchungsMonat(1), and calendar
                    // month and year are parsed back from that short date string.
                    bu.BELEGDATUM = faktoren.Wj_Beginn;
                    bu.WjMonat = 1;
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR = "SV";
                    bu.BUCHUNGSTEXT = "Saldovortrag";
                    // Debit is in column 12 and credit in column 13. An empty cell counts as 0,
                    // and a non-numeric one throws into the catch.
                    if (string.IsNullOrEmpty(cols[12].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[12].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[13].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[13].Replace("\"", ""));
                    }
                    // The amount is debit minus credit, rounded to cents. A debit of 1500.00 and a
                    // credit of 250.40 give 1249.6. A result of exactly 0.0 skips the row, so a
                    // balanced account produces no posting.
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    // The amount is also kept in BetragSaldovortrag. The counter account is the
                    // ledger opening-balance account, and the key is "7".
                    bu.BetragSaldovortrag = bu.BETRAG;
                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    bu.BUCHUNGSSL = "7";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Turns the rows of the fixed-asset file into postings on the column-0 account against the
        /// clearing account. Postings that touch one of the three opening-balance accounts get key
        /// "7" and a BetragSaldovortrag; all others get key "4". The document date is in column 29,
        /// the document number in 30 and the text in 25.
        /// </summary>
        private void BuchungenSachkonten(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    bu.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    // Convert.ToDateTime reads the document date with the current culture, and an
                    // unreadable value throws into the catch. The value is then passed to
                    // BelegdatumsPruefung_mit_BuchungsdatumTag together with faktoren.
                    bu.BELEGDATUM = cols[29].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    // The fiscal month is the number in the first two characters of column 11: a
                    // value starting with "03" gives 3. A one-digit month followed by a non-digit,
                    // such as "3-", throws.
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR = cols[30].Replace("\"", "");
                    // Semicolons in the text become hyphens, because the semicolon is the export's
                    // field separator.
                    bu.BUCHUNGSTEXT = cols[25].Replace("\"", "").Replace(";", "-");
                    // Debit is in column 20 and credit in column 21, here and in every posting
                    // reader below. An empty cell counts as 0.
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    // The counter account is the clearing account and "4" is the default key. The
                    // checks below change that to "7".
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    // Both sides are read as Int32, so an account number above 2147483647 throws
                    // into the catch. The ledger, customer and supplier opening-balance accounts
                    // are tried in that order, and a match on either side sets key "7" and copies
                    // the amount into BetragSaldovortrag.
                    if (Convert.ToInt32(bu.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt32(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        bu.BUCHUNGSSL = "7";
                        bu.BetragSaldovortrag = bu.BETRAG;
                    }
                    else if (Convert.ToInt32(bu.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt32(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        bu.BUCHUNGSSL = "7";
                        bu.BetragSaldovortrag = bu.BETRAG;
                    }
                    else if (Convert.ToInt32(bu.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt32(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        bu.BUCHUNGSSL = "7";
                        bu.BetragSaldovortrag = bu.BETRAG;
                    }
                    else
                    {
                        bu.BUCHUNGSSL = "4";
                    }
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Posts the account in column 0 of the payables file against the clearing account with key
        /// "4". There is no opening-balance switch here. The document date is in column 37, and
        /// column 28 fills both BELEGNR and BELEGNR2.
        /// </summary>
        private void BuchungenSachkonten2(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    bu.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    // The same column 37 and column 28 are read by BuchungenKreditoren, which
                    // reads this file a second time.
                    bu.BELEGDATUM = cols[37].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR2 = cols[28].Replace("\"", "");
                    bu.BELEGNR = cols[28].Replace("\"", "");
                    bu.BUCHUNGSTEXT = cols[25].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    // Debit minus credit keeps its sign on this side. The column-24 posting of the
                    // same row is negated, so the two postings point in opposite directions.
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Posts the account in column 24 of the payables file against the clearing account. Rows
        /// with an empty column 24 are skipped before any check. The sign of the amount is
        /// reversed, so a credit of 80 with no debit gives -80 and is posted as 80.
        /// </summary>
        private void BuchungenKreditoren(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 24 holds a second account for the row. Its column-0 account is posted
                    // separately by BuchungenSachkonten2.
                    bu.AltKonto = cols[24].Replace("\"", "");
                    if (string.IsNullOrEmpty(bu.AltKonto))
                    {
                        continue;
                    }
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    bu.BELEGDATUM = cols[37].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR2 = cols[28].Replace("\"", "");
                    bu.BELEGNR = cols[28].Replace("\"", "");
                    bu.BUCHUNGSTEXT = cols[25].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    // The negation comes after the zero test, so a balanced row is still dropped
                    // before its sign matters.
                    bu.BETRAG = bu.BETRAG * -1;
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Turns general ledger entries into postings on the column-0 account against the clearing
        /// account with key "4". This file uses different columns: the document date is in column
        /// 12 and the text in 16, while the document number is still in column 28 for both BELEGNR
        /// fields.
        /// </summary>
        private void BuchungenSachkonten3(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    bu.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    // Column 12 gives the document date here, while column 11 still gives the
                    // fiscal month.
                    bu.BELEGDATUM = cols[12].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR2 = cols[28].Replace("\"", "");
                    bu.BELEGNR = cols[28].Replace("\"", "");
                    // The posting text comes from column 16 in this file, not column 25.
                    bu.BUCHUNGSTEXT = cols[16].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Turns tax entries into postings on the column-0 account against the clearing account
        /// with key "4". The document date is in column 30, the document number in column 24 and
        /// the text in column 25. BELEGNR2 is not set.
        /// </summary>
        private void BuchungenSachkonten4(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    bu.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    // Column 30 gives the document date, and column 24 gives the document number
                    // below.
                    bu.BELEGDATUM = cols[30].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR = cols[24].Replace("\"", "");
                    bu.BUCHUNGSTEXT = cols[25].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Posts the account in column 0 of the receivables file against the clearing account with
        /// key "4". The document date is in column 38, the document number in column 29 and the
        /// text in column 25. The same rows are read again by BuchungenDebitoren for column 24.
        /// </summary>
        private void BuchungenSachkonten5(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    bu.AltKonto = cols[0].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    // The document date is in column 38, as in BuchungenDebitoren, which reads the
                    // same file.
                    bu.BELEGDATUM = cols[38].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR = cols[29].Replace("\"", "");
                    bu.BUCHUNGSTEXT = cols[25].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Posts the account in column 24 of the receivables file against the clearing account with
        /// key "4". Unlike BuchungenKreditoren, this reader has no early skip for an empty column
        /// 24, and the amount keeps the sign of debit minus credit. The date, number and text
        /// columns match BuchungenSachkonten5.
        /// </summary>
        private void BuchungenDebitoren(string path, Parameter.Faktoren faktoren, Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> records = Parameter.Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (var cols in records.Skip(1))
            {
                count++;
                Parameter.Buchung bu = new Parameter.Buchung();
                Parameter.Unterkonto uk = new Parameter.Unterkonto();
                try
                {
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // An empty column 24 goes on to SkipKonto_Check and Ermitteln_Konto as an
                    // empty string, and their results decide whether the row is kept.
                    bu.AltKonto = cols[24].Replace("\"", "");
                    double d;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        bu.AltKonto = d.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(bu.AltKonto, out d))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }
                    bu.BELEGDATUM = cols[38].Replace("\"", "");
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);
                    bu.WjMonat = Convert.ToInt32(cols[11].Replace("\"", "").Substring(0, 2));
                    bu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGNR = cols[29].Replace("\"", "");
                    bu.BUCHUNGSTEXT = cols[25].Replace("\"", "").Replace(";", "-");
                    if (string.IsNullOrEmpty(cols[20].Replace("\"", "")))
                    {
                        bu.BetragSoll = 0.0;
                    }
                    else
                    {
                        bu.BetragSoll = Convert.ToDouble(cols[20].Replace("\"", ""));
                    }
                    if (string.IsNullOrEmpty(cols[21].Replace("\"", "")))
                    {
                        bu.BetragHaben = 0.0;
                    }
                    else
                    {
                        bu.BetragHaben = Convert.ToDouble(cols[21].Replace("\"", ""));
                    }
                    bu.BETRAG = Math.Round(bu.BetragSoll - bu.BetragHaben, 2);
                    if (bu.BETRAG == 0.0)
                    {
                        continue;
                    }
                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    bu.BUCHUNGSSL = "4";
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception ex)
                {
                    if (bu.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            records.Clear();
        }
        /// <summary>
        /// Every file access in this class reads with this encoding, through File.ReadAllLines and
        /// PrepareData_LF. Set it before calling either public method when the export is not UTF-8.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;
    }
}
