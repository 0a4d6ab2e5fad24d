/*
 * Reads a ledger export made of semicolon-separated CSV files described by an index.xml and turns
 * it into the converter's client, account and booking records. CanConvert and SetControls let the
 * host pick this provider by its files or by name, and MandantenstammAusWirtschaftsjahr derives
 * one client record from index.xml, the chart of accounts and the customer and supplier files.
 * DatenEinlesen finds the CSVs and has DatenfelderErmitteln map each field name to its column from
 * index.xml. It then runs the customer, supplier, nominal-account and journal readers in that
 * order. The three master readers add accounts to kontenrahmen_Alt.dictSkipkonten, which the
 * journal reader consults, so that order must be kept.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most members are constant getters that tell the host which options this provider offers;
    /// only encoding, Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung can be
    /// set. Those four are the only instance state, so the import methods otherwise share data
    /// through their arguments.
    /// </summary>
    public class BueroWare : IThirdPartyProvider
    {
        /// <summary>
        /// Windows-1252 is used for all exported CSVs read through PrepareData.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        /// <summary>
        /// Constant. Kontenblatt_Buchungen posts every row that is not an opening balance against
        /// Neu_Skr_VerrechnungsKonto with key "4".
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling and tax-key handling are reported as not supported by this provider.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Each option comes as an Enabled/Checked pair. Fixed assets, open-item lists and balance
        /// lists are off and locked, while bookings, customers, nominal ledger, suppliers and
        /// nominal accounts are on and can be switched.
        /// </summary>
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

        /// <summary>
        /// The client option is checked but disabled, so the user cannot turn it off.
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
        /// FreieFelder is true because the journal reader fills BU_FREIESFELD1 to BU_FREIESFELD4
        /// with the old counter-account, the tax rate, the tax amount and the tax account.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return false; } }

        /// <summary>
        /// Prefix replacing and prepending are unavailable, and both prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Object.ToString is not overridden in this class, so this returns the full type name.
        /// Callers take the text after the last dot, which gives "BueroWare".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Works on file names only: the directory part of each path is ignored and no file is
        /// opened. An empty sequence, or any set that lacks one of the three files, gives false.
        /// One path can set more than one flag.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The search strings are lower case because each file name is lowered before it is
            // compared.
            string journal_mit = "journal_mit";
            string kontenplan = "kontenplan.csv";
            string index = "index.xml";

            bool journal_mit_exist = false;
            bool kontenplan_exist = false;
            bool ändering_index = false;

            foreach (var fremdanbieter in FremdanbieterInfos)
            {
                FileInfo csv = new FileInfo(fremdanbieter);

                // Because the name is lowered first, "JOURNAL_MIT_X.CSV" matches just as well as
                // "journal_mit_x.csv".
                if (csv.Name.ToLower().Contains(journal_mit))
                {
                    journal_mit_exist = true;
                }

                if (csv.Name.ToLower().Contains(kontenplan))
                {
                    kontenplan_exist = true;
                }

                // Equals, not Contains, so a file such as "old_index.xml" does not count.
                if (csv.Name.ToLower().Equals(index))
                {
                    ändering_index = true;
                }
            }

            // All three files must be present. "journal_mit" and "kontenplan.csv" only need to be
            // contained in the name, while index.xml must match exactly, ignoring case.
            return journal_mit_exist && kontenplan_exist && ändering_index;
        }

        /// <summary>
        /// These are the provider names this class answers to. SetControls compares against them.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "BüroWare", "Opensoft" };
        }

        /// <summary>
        /// Answers only whether ProviderName is one of the names from EmbeddedProvider. It compares
        /// and changes no control or property.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool set_Controls = false;
            // The list is rebuilt on each call. The comparison is exact and case-sensitive.
            EmbeddedProvider();
            foreach (var provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    set_Controls = true;
                    break;
                }
            }

            return set_Controls;
        }

        /// <summary>
        /// Builds the client record for one period folder. Each return hands back a list with this
        /// single record, and failure shows as Result false or an empty Mandantennummer. The steps
        /// run in this order: provider check, name and place from index.xml, chart and account
        /// lengths from the CSVs, and finally saved values from dtb_mandant2.csv.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> MandantenstammOk = new List<Mandantenstamm>();

            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Only manual detection runs the provider check. Automatic detection treats the check
            // as passed.
            if (ErkennungArt == "manuell")
            {
                // The check receives the record, and Result is read right after it. What the check
                // leaves there decides the next branch.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            
            // If the answer is not OK, neither branch below runs. The record, still with Result
            // false, goes straight to the saved-data step at the end and is returned.
            if (!mandantenstamm.Result)
            {
                // A failed manual check whose message is acknowledged with OK still returns the
                // record, with an empty client number.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = String.Empty;
                    MandantenstammOk.Add(mandantenstamm);
                    return MandantenstammOk;
                }
            }
            else
            {
                List<string> checkKonto = new List<string>();
                // With no wildcard, only files named kontenplan.csv count, found in any subfolder;
                // on Windows the name matches regardless of case. This call is outside any try, so
                // a missing PathZeitraum throws to the caller.
                checkKonto = Directory.EnumerateFiles(PathZeitraum, "kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();
                // More than one chart of accounts below the period folder means several years were
                // exported together. Detection stops with an error entry and an empty client
                // number.
                if (checkKonto.Count > 1)
                {
                    // The error helper gets the number of charts found and the class name
                    // "BueroWare".
                    mandantenstamm.Error_AnzahlJahre_Result(checkKonto.Count, NameDerKlasse.Split('.').Last()).ToString();
                    checkKonto.Clear();
                    mandantenstamm.Mandantennummer = String.Empty;
                    mandantenstamm.Result = false;
                    MandantenstammOk.Add(mandantenstamm);
                    return MandantenstammOk;
                }

                try
                {
                    // Every index.xml below the period folder is read. Each one overwrites the
                    // fields set by the one before, so with several files the one enumerated last
                    // decides.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        FileInfo fi = new FileInfo(file);
                        string newFolder = fi.Directory.Name;

                        List<string> schl = new List<string>();

                        XmlDocument doc = new XmlDocument();
                        doc.Load(fi.FullName);
                        // GetElementsByTagName matches DataSupplier elements at any depth under
                        // the root.
                        XmlNodeList Parentnode = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < Parentnode.Count; i++)
                        {
                            // Removing "/" turns closing tags into opening-like tags, so the split
                            // below separates the Name, Location and Comment values.
                            schl.Add(Parentnode[i].InnerXml.Replace("/", ""));
                        }

                        for (int j = 0; j < schl.Count; j++)
                        {
                            string[] sep = { "<Name>", "<Location>", "<Comment>" };

                            // Example:
                            // "<Name>Firma</Name><Location>Stadt</Location><Comment>c</Comment>"
                            // becomes
                            // "<Name>Firma<Name><Location>Stadt<Location><Comment>c<Comment>" and
                            // splits into "", "Firma", "", "Stadt", "", "c", "". A "/" inside a
                            // value is lost as well, and a different child order moves the values
                            // to other indexes.
                            string[] data = schl[j].Split(sep, StringSplitOptions.None);

                            // Index 1 is the text after "<Name>" and index 3 the text after
                            // "<Location>". With several DataSupplier nodes, the last one wins. An
                            // escaped ampersand is written as "und".
                            mandantenstamm.Name1 = data[1].Replace("&amp;", "und");
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                            // With fewer than three separators in the node, data[3] does not
                            // exist, and the catch below shows the exception text.
                            mandantenstamm.Ort = data[3].Replace("&amp;", "und");
                            // PathOriginalFibu is the folder that holds index.xml.
                            mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception ex)
                {

                    // The error is only shown. Detection goes on with the chart of accounts, and
                    // name and place keep whatever they held.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    // Any exception from here to the end of the length scan makes the catch below
                    // return the record as failed. Examples are a chart row with fewer than four
                    // fields or a non-numeric account before "/".
                    List<string> Dateien_Kontenplan = new List<string>();
                    List<string> Zeilen_Kontenplan = new List<string>();

                    // The count check above already returned for two or more charts, so at most
                    // one file is read here.
                    Dateien_Kontenplan = Directory.EnumerateFiles(PathZeitraum, "kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    // Without a chart, the seven accounts are not searched and SkrParameter is not
                    // called, but the length scan below still runs.
                    if (Dateien_Kontenplan.Count > 0)
                    {
                        // Position_Kállzsvfnwfriffdschl (1) is the column compared with the
                        // prefixes. Position_Kállzsvfnwfriffdsfklffddhl (0) is the column the
                        // account is taken from.
                        int Position_Kállzsvfnwfriffdschl = 1;
                        int Position_Kállzsvfnwfriffdsfklffddhl = 0;

                        // Each account stays empty when no row matches its prefix.
                        string Konto_Bank = string.Empty;
                        string Konto_Debitoren = string.Empty;
                        string Konto_Geldtransit = string.Empty;
                        string Konto_Kasse = string.Empty;
                        string Konto_Edv = string.Empty;
                        string Konto_Saldenvortrag = string.Empty;
                        string Konto_kreditoren = string.Empty;




                        // The whole file is read with the encoding property, and every line,
                        // including the first, goes through each search.
                        Zeilen_Kontenplan = File.ReadAllLines(Dateien_Kontenplan[0], encoding).ToList();

                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            // Only rows of type "s" in column 3 count. The first row whose
                            // description starts with the given text supplies the account. These
                            // are the same seven searches with different prefixes.
                            if ((Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s") &
                                (Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("bank")))
                            {
                                Konto_Bank = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                // The account number is the part before "/", parsed as Int64 so
                                // leading zeros go away: "00001200/x" gives "1200". A non-numeric
                                // value throws, and the catch below returns the client as failed.
                                Konto_Bank = Convert.ToString(Convert.ToInt64((Konto_Bank.Split('/').ElementAt(0))));
                                break;
                            }

                        }

                        // The prefixes are written in lower case because they are compared with
                        // lowered text. A prefix with a capital letter would never match.
                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            if ((Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s") && (Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("forderungen aus l.u.l.")))
                            {
                                Konto_Debitoren = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                Konto_Debitoren = Convert.ToString(Convert.ToInt64((Konto_Debitoren.Split('/').ElementAt(0))));
                                break;
                            }
                        }

                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            if ((Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s") && (Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("geldtransit")))
                            {
                                Konto_Geldtransit = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                Konto_Geldtransit = Convert.ToString(Convert.ToInt64((Konto_Geldtransit.Split('/').ElementAt(0))));
                                break;
                            }
                        }

                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            if ((Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s") && (Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("kasse")))
                            {
                                Konto_Kasse = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                Konto_Kasse = Convert.ToString(Convert.ToInt64((Konto_Kasse.Split('/').ElementAt(0))));
                                break;
                            }
                        }

                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            if (Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s" && Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("edv"))
                            {
                                Konto_Edv = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                Konto_Edv = Convert.ToString(Convert.ToInt64((Konto_Edv.Split('/').ElementAt(0))));

                                break;
                            }

                        }

                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            // This prefix contains "ä", so it only matches when the file was
                            // decoded with the code page it was written in.
                            if ((Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s") && (Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("saldenvorträge, sachkonten")))
                            {
                                Konto_Saldenvortrag = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                Konto_Saldenvortrag = Convert.ToString(Convert.ToInt64((Konto_Saldenvortrag.Split('/').ElementAt(0))));
                                break;
                            }
                        }

                        for (int i = 0; i < Zeilen_Kontenplan.Count; i++)
                        {
                            if ((Zeilen_Kontenplan[i].Split(';').ElementAt(3).Replace("\"", String.Empty).ToLower() == "s") && (Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdschl).Replace("\"", String.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen")))
                            {
                                Konto_kreditoren = Zeilen_Kontenplan[i].Split(';').ElementAt(Position_Kállzsvfnwfriffdsfklffddhl).Replace("\"", String.Empty);
                                Konto_kreditoren = Convert.ToString(Convert.ToInt64((Konto_kreditoren.Split('/').ElementAt(0))));
                                break;
                            }
                        }


                        // SkrParameter derives the chart and the nominal account length from the
                        // seven accounts. Any account not found is passed on as an empty string.
                        mandantenstamm.SkrParameter(mandantenstamm, Konto_Bank, Konto_Debitoren, Konto_Geldtransit, Konto_Kasse, Konto_Edv, Konto_Saldenvortrag, Konto_kreditoren);

                        // A derived nominal length is marked as determined rather than entered.
                        if (!String.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    // The rest of this block measures the number lengths of customer and supplier
                    // accounts from their master files.
                    string debitorenstamm = "debitorenstamm.csv";
                    string kreditorenstamm = "kreditorenstamm.csv";

                    List<string> Zeilen_Dateien = new List<string>();
                    List<string> Zeilen_Kontenstamm = new List<string>();

                    List<int> LaengeDebitoren = new List<int>();
                    List<int> LaengeKreditoren = new List<int>();
                    List<int> LaengeAll = new List<int>();

                    Zeilen_Dateien = Directory.EnumerateFiles(PathZeitraum, debitorenstamm.ToLower(), SearchOption.AllDirectories).ToList();
                    if (Zeilen_Dateien.Count > 0)
                    {
                        // This read uses code page 1252 directly instead of the encoding property,
                        // so changing the property does not affect this scan.
                        Zeilen_Kontenstamm = File.ReadAllLines(Zeilen_Dateien[0], System.Text.Encoding.GetEncoding(1252)).ToList();

                        foreach (string stammzeilen in Zeilen_Kontenstamm)
                        {
                            // Both straight and typographic quotes are stripped before measuring.
                            string Konto = stammzeilen.Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            // Parsing and reprinting drops leading zeros, so "010000" counts as
                            // length 5, not 6.
                            if (Double.TryParse(Konto, out Double convert))
                            {
                                Konto = convert.ToString();
                            }

                            // Each line adds one length, whether or not it parsed as a number. A
                            // non-numeric first column counts with its raw length.
                            LaengeDebitoren.Add(Konto.Length);
                            // LaengeAll collects the lengths of both files in one list, customers
                            // first.
                            LaengeAll.Add(Konto.Length);

                        }

                    }

                    // Both lists are emptied so the supplier pass starts with nothing.
                    Zeilen_Dateien.Clear();
                    Zeilen_Kontenstamm.Clear();

                    // This is the same measurement, applied to the supplier master file.
                    Zeilen_Dateien = Directory.EnumerateFiles(PathZeitraum, kreditorenstamm.ToLower(), SearchOption.AllDirectories).ToList();
                    if (Zeilen_Dateien.Count > 0)
                    {
                        Zeilen_Kontenstamm = File.ReadAllLines(Zeilen_Dateien[0], System.Text.Encoding.GetEncoding(1252)).ToList();

                        foreach (string stammzeilen in Zeilen_Kontenstamm)
                        {

                            string Konto = stammzeilen.Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            if (Double.TryParse(Konto, out Double convert))
                            {
                                Konto = convert.ToString();
                            }

                            LaengeKreditoren.Add(Konto.Length);
                            LaengeAll.Add(Konto.Length);

                        }

                    }

                    // The collected lengths go to Personen_Laengen, which can clear Result and so
                    // stop detection below.
                    mandantenstamm.Personen_Laengen(mandantenstamm, LaengeDebitoren, LaengeKreditoren, LaengeAll);

                    // On a length conflict, the record goes back with an empty client number, as
                    // in the other failure paths.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = String.Empty;
                        MandantenstammOk.Add(mandantenstamm);


                        return MandantenstammOk;
                    }

                    LaengeDebitoren.Clear();
                    LaengeKreditoren.Clear();
                    LaengeAll.Clear();

                    Dateien_Kontenplan.Clear();
                    Zeilen_Dateien.Clear();
                    Zeilen_Kontenstamm.Clear();
                    Zeilen_Kontenplan.Clear();
                }
                catch (Exception)
                {
                    mandantenstamm.Mandantennummer = String.Empty;
                    mandantenstamm.Result = false;
                    MandantenstammOk.Add(mandantenstamm);
                    return MandantenstammOk;
                }

            }

            // If saved client data exists in the archive, it is applied last, over the detected
            // values.
            string Datei_TorderelMand = "dtb_mandant2.csv";

            List<string> Zeilen_DateienExtfile = new List<string>();

            // This step also runs on the manual-check path whose answer was not OK, so saved
            // values can land on a record with Result false. The name has no wildcard and must
            // match exactly.
            Zeilen_DateienExtfile = Directory.EnumerateFiles(PathZeitraum, Datei_TorderelMand, SearchOption.AllDirectories).ToList();
            if (Zeilen_DateienExtfile.Count > 0)
            {
                // The method gets the record and every matching path found below the period
                // folder.
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, Zeilen_DateienExtfile);
            }

            // On the success path the record keeps the Result set by the earlier steps.
            MandantenstammOk.Add(mandantenstamm);
            
            return MandantenstammOk;
        }

        /// <summary>
        /// Runs one import from faktoren.Path_Import into thirdPartyProvidersImport. The readers
        /// run in the order customers, suppliers, nominal accounts, journal. The first three put
        /// account numbers into kontenrahmen_Alt.dictSkipkonten, and Kontenblatt_Buchungen drops
        /// journal rows on those accounts.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            //Pfad einlesen und Dateien einlesen
            FileInfo fi = default(FileInfo);

            // A file that is not found, or whose option in faktoren is off, keeps an empty path,
            // and its reader is not called.
            string pfad_debitor = string.Empty;
            string pfad_kreditor = string.Empty;
            string pfad_konten = string.Empty;
            string pfad_buchung = string.Empty;

            // If several files share a name, the last one enumerated wins.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories).ToList())
            {
                fi = new FileInfo(file);
                string fileN = fi.Name.ToLower();

                // The master files and the chart need their exact name, while the journal only
                // needs "journal_mit" in its name, as in CanConvert.
                if (fileN.Equals("debitorenstamm.csv") && faktoren.Chk_Debitoren)
                {
                    pfad_debitor = fi.FullName;

                }
                if (fileN.Equals("kreditorenstamm.csv") && faktoren.Chk_Kreditoren)
                {
                    pfad_kreditor = fi.FullName;

                }
                if (fileN.Equals("kontenplan.csv") && faktoren.Chk_Sachkonten)
                {
                    pfad_konten = fi.FullName;

                }

                // If several files contain "journal_mit", only the last one enumerated is
                // imported.
                if (fileN.Contains("journal_mit") && faktoren.Chk_Buchungen)
                {
                    pfad_buchung = fi.FullName;
                }
            }

            //index.xml Datei ist leider enscheidend, da JTL 2020 und der neue Kernel die csv falsch exportieren - String länge ist meist grösser 
            //als im Kontenstamm zu sehen - ganz schlecht, aus dem grund wird die aufbereitung der csv Datei eingestellt wenn es index.xml nicht gibt 

            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            //Debitoren
            if (!string.IsNullOrEmpty(pfad_debitor))
            {
                // DatenfelderErmitteln runs whether or not any file was found. Every reader gets
                // its column positions only from the maps it has just built.
                StammDebitoren(pfad_debitor, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Kreditoren
            if (!string.IsNullOrEmpty(pfad_kreditor))
            {
                StammKreditoren(pfad_kreditor, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Sachkonten
            if (!string.IsNullOrEmpty(pfad_konten))
            {
                StammSachkonten(pfad_konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Buchungen
            if (!string.IsNullOrEmpty(pfad_buchung))
            {
                // This reader runs last, so every skip entry from the master readers exists before
                // the first journal row is checked.
                Kontenblatt_Buchungen(pfad_buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Builds the four field-to-column maps from index.xml. Each Table is assigned to a map by
        /// the text of its URL. Each VariableLength child with a Name gets the next column number,
        /// starting at 0, so children "KONTO_NR", "KONTO_BEZ" and "NAME" map to 0, 1 and 2.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The maps are recreated on every run, so column positions from an earlier import
            // never leak into this one. A missing or broken index.xml leaves them empty, and every
            // reader then skips all rows because KONTO_NR is not found.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            string index = "index.xml";
            List<string> Zeilen_Dateien_Index = new List<string>();
            // The search covers all subfolders of Path_Import and needs the exact file name.
            Zeilen_Dateien_Index = Directory.EnumerateFiles(faktoren.Path_Import, index.ToLower(), SearchOption.AllDirectories).ToList();

            // When no index.xml exists at all, no message is shown and the maps stay empty.
            if (Zeilen_Dateien_Index.Count > 0)
            {
                // The path is a file. DirectoryInfo plus Parent yields its folder, and index.xml
                // is then reloaded from there, always the first one found.
                DirectoryInfo dirInfo = new DirectoryInfo(Zeilen_Dateien_Index.First());
                dirInfo = dirInfo.Parent;

                // The file was just found at this place, so this normally holds. The else shows a
                // message if the file is gone.
                if (File.Exists(Path.Combine(dirInfo.FullName, index)))
                {
                    //index.xml verarbeiten
                    XmlDocument doc = new XmlDocument();

                    try
                    {
                        // Load throws on a malformed document, and the catch below reports it.
                        // Table elements are taken at any depth under any Media element. Each URL
                        // is lowered and matched by substring, so one URL can fill two maps. A
                        // Table without a URL child throws on InnerText, which ends the loop
                        // through that catch and keeps what was mapped.
                        doc.Load(Path.Combine(dirInfo.FullName, index));

                        //Variable Längen

                        foreach (XmlNode n1 in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            //DEBITOREN
                            if ((n1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debitorenstamm.csv"))
                            {
                                // If VariableLength is missing, the foreach throws on null, and
                                // the catch below moves on to the next table.
                                XmlNode xFixedLength = n1.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode selectNode in xFixedLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        // A child without a Name is skipped and does not use up a
                                        // column number.
                                        try
                                        {
                                            datenfeld.Feld = selectNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        // Dictionary.Add throws on a duplicate field name. The
                                        // outer catch then continues with the next table and keeps
                                        // the fields already mapped. The mapped value is the
                                        // column position in the CSV, counting only the children
                                        // that have a Name.
                                        thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            //KREDITOREN
                            if ((n1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kreditorenstamm.csv"))
                            {
                                XmlNode xFixedLength = n1.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode selectNode in xFixedLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = selectNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            //Sachkonten
                            if ((n1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontenplan.csv"))
                            {
                                XmlNode xFixedLength = n1.SelectSingleNode("VariableLength");

                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode selectNode in xFixedLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = selectNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }


                            //Buchungen
                            if ((n1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journal_mit"))
                            {
                                // This block ends with an empty catch instead of continue. It is
                                // the last block in the loop, so the effect is the same.
                                XmlNode xFixedLength = n1.SelectSingleNode("VariableLength");

                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode selectNode in xFixedLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = selectNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception)
                                {
                                }

                            }
                        }
                    }
                    catch (Exception ex)
                    {

                        // After this message the method returns normally, and DatenEinlesen still
                        // calls the readers. Maps left empty make them skip every row.
                        MessageBox.Show(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                     }
                else
                {

                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln",  MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                Zeilen_Dateien_Index.Clear();
            }
        }

        /// <summary>
        /// Reads the customer master CSV into ListeStammDebitoren, sorted by account. The old
        /// number of each row is converted through the old chart, checked to be numeric, multiplied
        /// and range-checked. Rows that fail these checks go to the shared notice list instead. The
        /// collective account from SACHKONTO_NUMMER is then put on the journal skip list.
        /// </summary>
        private void StammDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] separatorCSV;
            separatorCSV = new string[] { ";" };

            // Rows come from PrepareData split on ";" in the configured encoding. Every column
            // index comes from Dict_Debitoren.
            List<string[]> listePath = Faktoren.PrepareData(path, separatorCSV, encoding);
            // Zeilennummer counts every row from 1, skipped rows included, so the number in the
            // error dialog matches the row's position in listePath.
            int Zeilennummer = 0;

            foreach (string[] pathPerm in listePath)
            {
                Zeilennummer++;
                // n is reused as the out target of every column lookup.
                int n = 0;

                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    //CSV
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_NR", out n))
                    {
                        // A column index beyond the row's length throws into the row error
                        // handler.
                        personenkonto.AltKonto = pathPerm[n].Replace("\"", "");

                        //2020 JTL Format kann falsch sein in Exel. 120043844.0 gibt es nicht sondern
                        //120043844
                        if (Double.TryParse(personenkonto.AltKonto, out Double convertX))
                        {
                            // Reprinting drops leading zeros, so "0012345" becomes "12345". Text
                            // that does not parse stays unchanged.
                            personenkonto.AltKonto = convertX.ToString();

                        }

                        // The converter gets KrWechselAktiv, which also decides below whether a
                        // non-numeric result is reported or dropped.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A converted account that is not numeric is listed as rejected when no
                        // chart change is active. With a chart change it is silently dropped.
                        if (!double.TryParse(personenkonto.KONTO, out Double convert))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                // Liste_Hinweis_Konten_Personenkonten is reached through the type,
                                // not the argument, so it is static and shared by customers and
                                // suppliers. Nothing in this class resets it.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // The multiplier widens account numbers: 10000 with a multiplier of 10
                        // gives 100000.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Out of the new customer range, OK keeps the row as a notice and goes on.
                        // Any other answer aborts the whole customer import.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // Both bounds are inclusive. A row out of range goes to the notice
                            // list without Abgelehnt set, unlike the non-numeric case above.
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                // Returning here skips the rest of the file and the final sort, so
                                // the rows added so far stay in file order.
                                return;
                            }
                        }
                    }
                    else
                    {
                        // A row without a KONTO_NR column is skipped, so without a mapping every
                        // row is skipped.
                        continue;
                    }

                    // Every field from here on is optional. A column missing from the map leaves
                    // the property at its default.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_BEZ", out n))
                    {
                        personenkonto.BEZEICHNUNG = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("NAME", out n))
                    {
                        personenkonto.BEZEICHNUNG2 = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STRASSE", out n))
                    {
                        personenkonto.STRASSE = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out n))
                    {
                        personenkonto.PLZ = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ORT", out n))
                    {
                        personenkonto.ORT = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LAND", out n))
                    {
                        personenkonto.LAND = pathPerm[n].Replace("\"", "");

                        // Only a two-letter value is taken as an ISO code. "DE" is then shortened
                        // to "D" in LAND, and LandIsoCode keeps "DE".
                        if (pathPerm[n].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = pathPerm[n].Replace("\"", "");
                            // Only a two-letter value reaches this line, so "DE" is the only value
                            // this replacement changes.
                            personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USTID_STAMM", out n))
                    {
                        // Spaces, hyphens and dots are stripped from the VAT ID: "DE 123-456.789"
                        // becomes "DE123456789".
                        personenkonto.USTID = pathPerm[n].Replace("\"", "").Replace(" ", string.Empty);
                        personenkonto.USTID = personenkonto.USTID.Replace("-", string.Empty).Replace(".", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STNR", out n))
                    {
                        personenkonto.STEUERNUMMER = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_ART", out n))
                    {
                        personenkonto.TypKonto = pathPerm[n].Replace("\"", "");
                    }


                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("SACHKONTO_NUMMER", out n))
                    {
                        // Only the part before "/" is the account, and Int64 drops leading zeros.
                        string[] NKO = pathPerm[n].Replace("\"", "").Split('/');
                        // Example: "00001400/Text" gives "1400". An empty or non-numeric part
                        // before "/" throws into the row error handler, and the row is not added.
                        personenkonto.VERDICHTKONTO = Convert.ToInt64(NKO[0]).ToString();

                        // The customer's collective nominal account goes into the skip list under
                        // its old number, before conversion. Journal rows posted on it are then
                        // skipped, because the same postings arrive per customer account. If this
                        // method did not run before Kontenblatt_Buchungen, those rows would be
                        // kept.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }
                        
                        // Only the skip entry uses the old number. The record stores the converted
                        // one.
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        // After conversion, a sub-account suffix after "." is cut off, so only the
                        // main account is kept.
                        string[] Vk = personenkonto.VERDICHTKONTO.Split('.');
                        if (Vk.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = Vk[0];
                        }

                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            // The converted value must be numeric here, or Convert.ToInt64 throws
                            // into the row error handler.
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                    }

                    // Only rows that passed every check reach the master list.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    // OK in the error dialog skips just this row. Any other answer stops the
                    // import of this file.
                    if (personenkonto.ErrorResult(ex, Zeilennummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            listePath.Clear();

            // The numeric sort throws if any KONTO is not numeric. Rows that reach this point
            // passed the numeric check.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Handles the supplier master file the way StammDebitoren handles customers, using
        /// Dict_Kreditoren, the supplier range and ListeStammKreditoren. Its collective accounts go
        /// into the same skip list and its notices into the same static list.
        /// </summary>
        private void StammKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] separatorCSV;
            separatorCSV = new string[] { ";" };

            List<string[]> listePath = Faktoren.PrepareData(path, separatorCSV, encoding);
            int Zeilennummer = 0;

            foreach (string[] pathPerm in listePath)
            {
               
                Zeilennummer++;
                int n = 0;

                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    //CSV
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_NR", out n))
                    {
                        // The value is unquoted and, if numeric, reprinted without leading zeros,
                        // as for customers.
                        personenkonto.AltKonto = pathPerm[n].Replace("\"", "");

                        //2020 JTL Format kann falsch sein in Exel. 120043844.0 gibt es nicht sondern
                        //120043844
                        if (Double.TryParse(personenkonto.AltKonto, out Double convertX))
                        {
                            personenkonto.AltKonto = convertX.ToString();

                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric converted number is rejected or dropped depending on
                        // KrWechselAktiv, as for customers.
                        if (!double.TryParse(personenkonto.KONTO, out Double convert))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // The multiplier works as for customers: 70000 times 10 gives 700000.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Out of the new supplier range, OK keeps the row as a notice and anything
                        // else aborts.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                // Any answer but OK ends the supplier import here, before the
                                // sort.
                                return;
                            }
                        }
                    }
                    else
                    {
                        // Without a KONTO_NR column, every supplier row is skipped.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_BEZ", out n))
                    {
                        personenkonto.BEZEICHNUNG = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("NAME", out n))
                    {
                        personenkonto.BEZEICHNUNG2 = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STRASSE", out n))
                    {
                        personenkonto.STRASSE = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out n))
                    {
                        personenkonto.PLZ = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ORT", out n))
                    {
                        personenkonto.ORT = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LAND", out n))
                    {
                        personenkonto.LAND = pathPerm[n].Replace("\"", "");

                        // A two-letter country becomes the ISO code, with "DE" shortened to "D" in
                        // LAND.
                        if (pathPerm[n].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = pathPerm[n].Replace("\"", "");
                            personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("USTID_STAMM", out n))
                    {
                        personenkonto.USTID = pathPerm[n].Replace("\"", "").Replace(" ", string.Empty);
                        personenkonto.USTID = personenkonto.USTID.Replace("-", string.Empty).Replace(".", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STNR", out n))
                    {
                        personenkonto.STEUERNUMMER = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_ART", out n))
                    {
                        personenkonto.TypKonto = pathPerm[n].Replace("\"", "");
                    }


                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("SACHKONTO_NUMMER", out n))
                    {
                        string[] NKO = pathPerm[n].Replace("\"", "").Split('/');
                        // The part before "/" must be a number. Otherwise the row error handler
                        // runs and the supplier is not added.
                        personenkonto.VERDICHTKONTO = Convert.ToInt64(NKO[0]).ToString();

                        // Same as for customers: the supplier collective account is put on the
                        // skip list so its journal rows are ignored.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }

                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        string[] Vk = personenkonto.VERDICHTKONTO.Split('.');
                        if (Vk.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = Vk[0];
                        }

                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                    }

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    // OK skips the row. Any other answer stops reading this file and leaves the
                    // list unsorted.
                    if (personenkonto.ErrorResult(ex, Zeilennummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            listePath.Clear();

            // Every row added in this run got through Convert.ToInt64 in the range check, so the
            // numeric sort can handle those rows.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the chart CSV into ListeStammSachkonten and, for dotted account numbers, into
        /// ListeStammUnterkonten. Only type "s" rows with a KONTO_NR are taken. Each number is
        /// converted through the old chart, and a dotted result is split into main account and
        /// sub-account. Both lists are sorted at the end, and the 9000-based skip entries are added
        /// last.
        /// </summary>
        private void StammSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] separatorCSV;
            separatorCSV = new string[] { ";" };

            List<string[]> listePath = Faktoren.PrepareData(path, separatorCSV, encoding);
            int Zeilennummer = 0;

            foreach (string[] pathPerm in listePath)
            {
                Zeilennummer++;
                int n = 0;

                // A new Unterkonto is made for each row and is only filled when the account has a
                // sub-account part.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_ART", out n))
                    {
                        sachkonto.TypKonto = pathPerm[n].Replace("\"", "");

                        // Only type "s" rows are nominal accounts, and all others are skipped. If
                        // there is no KONTO_ART column, no row is filtered.
                        if (sachkonto.TypKonto.ToLower() != "s")
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_NR", out n))
                    {
                        // The part before "/" is the old account number.
                        string[] kontoNr = pathPerm[n].Replace("\"", "").Split('/');
                        // Example: "00001200/Bank" gives "00001200", which the parse below turns
                        // into "1200".
                        sachkonto.AltKonto = kontoNr[0];

                        //2020 JTL Format kann falsch sein in Exel. 120043844.0 gibt es nicht sondern 120043844

                        if (Double.TryParse(sachkonto.AltKonto, out Double convertX))
                        {
                            sachkonto.AltKonto = convertX.ToString();

                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A numeric converted account is kept. A non-numeric one is rejected or
                        // dropped, depending on the chart change.
                        if (double.TryParse(sachkonto.KONTO, out Double convert))
                        {
                            //in den Toolbox zu übernehmen
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                // Rejected accounts go to the static nominal-account notice list,
                                // which is shared like the personal-account one.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        // Without a KONTO_NR column, every row is skipped.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_BEZ", out n))
                    {
                        // The description fills both the short text and the long text.
                        sachkonto.KURZBEZ = pathPerm[n].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = pathPerm[n].Replace("\"", "");
                    }


                    //prüfung uk
                    string[] uk = sachkonto.KONTO.Split('.');
                    // A "." in the converted account marks a sub-account. "1200.01" gives main
                    // account "1200" and sub-account "01", which takes the description. The main
                    // account then goes in with empty descriptions.
                    if (uk.Length > 1)
                    {
                        sachkonto.KONTO = uk[0];
                        // UnterkontoSachkontoErmitteln receives the description before the two
                        // lines below clear it, so their order matters. Mandant_Nummer_Neu must be
                        // numeric, or Convert.ToInt64 throws into the row handler.
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, uk[1], sachkonto.BEZEICHNUNG, uk[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_ART", out n))
                    {
                        sachkonto.TypKonto = pathPerm[n].Replace("\"", "");
                    }

                    // Numbers are only extended when the main account parses as a number.
                    if (Double.TryParse(sachkonto.KONTO, out Double convert1))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    //Problem bei freien Sachkonten "S" existiert nicht in der csv
                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                    // Only rows that produced a sub-account add one.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row. Any other answer stops the file and also skips the sorts
                    // and the skip entries below.
                    if (sachkonto.ErrorResult(ex, Zeilennummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            listePath.Clear();

            // Both sorts are numeric and throw on a non-numeric KONTO.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // This is reached only when the whole file was read. An early return above leaves
            // these entries out.
            if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (faktoren.Skr_Alt == "3" || faktoren.Skr_Alt == "4")
                {
                    // With a booking-record preparation of 1 on old chart 3 or 4, accounts 9000
                    // and 9002 to 9009 are added to the skip list. They are scaled by the
                    // nominal-account multiplier, so a multiplier of 10 gives "90000", "90020" and
                    // so on. Journal rows on these accounts are then dropped by SkipKonto_Check in
                    // Kontenblatt_Buchungen, which is why StammSachkonten must run first.
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9000 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9000 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9002 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9002 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9003 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9003 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9004 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9004 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9005 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9005 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9006 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9006 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9007 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9007 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9008 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9008 * faktoren.Multiplikator_Sachkonten), 0); }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9009 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9009 * faktoren.Multiplikator_Sachkonten), 0); }
                }
            }
        }

        /// <summary>
        /// Reads the journal CSV into ListeBuchung in file order. Each row resolves its account and
        /// is dropped if that account is on the skip list. It then reads dates, amounts and tax
        /// fields and ends with a posting key and counter-account: "7" for opening balances, "4"
        /// against the clearing account otherwise.
        /// </summary>
        private void Kontenblatt_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //csv einlesen
            string[] separatorCSV;
            separatorCSV = new string[] { ";" };

            List<string[]> listePath = Faktoren.PrepareData(path, separatorCSV, encoding);
            int Zeilennummer = 0;

            foreach (string[] pathPerm in listePath)
            {
                Zeilennummer++;

                int n = 0;
                // Each row gets its own Buchung and Unterkonto. The Unterkonto is only handed to
                // Ermitteln_Konto and is not stored here.
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_NR", out n))
                    {
                        // A number before "/" is used without leading zeros. Anything else falls
                        // back to the raw text, for example a non-numeric personal account.
                        try
                        {
                            string[] kontoNr = pathPerm[n].Replace("\"", "").Split('/');
                            // Example: "00001200/Bank" gives "1200". A value such as "K100" fails
                            // the conversion, and the catch keeps the whole unquoted text,
                            // including any part after "/".
                            buchung.AltKonto = Convert.ToInt64(kontoNr[0]).ToString();
                        }
                        catch (Exception ex)
                        {
                            buchung.AltKonto = pathPerm[n].Replace("\"", "");
                        }

                        //2020 JTL Format kann falsch sein in Exel. 120043844.0 gibt es nicht sondern
                        //120043844

                        if (Double.TryParse(buchung.AltKonto, out Double convertX))
                        {
                            // After the Int64 step this only changes fallback text that happens to
                            // parse as a number.
                            buchung.AltKonto = convertX.ToString();
                        }

                        bool skip = false;
                        //Abfrage ob is Double... über Sachkonto oder Personenkonto!
                        if (Double.TryParse(buchung.AltKonto, out Double convert))
                        {
                            // The master readers write skip keys without leading zeros, so the
                            // lookup key is normalised the same way before the check.
                            skip = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(buchung.AltKonto)).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Skipped rows are collective or 9000-range accounts registered by the
                        // master data imports.
                        if (skip)
                        {
                            continue;
                        }

                        // The resolved account is stored as text, and Abgelehnt is read right
                        // after this call.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        // A booking whose account could not be converted is only listed as a
                        // notice.
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        // Rows without a KONTO_NR column are skipped.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTO_NR", out n))
                    {
                        try
                        {
                            string[] GKto = pathPerm[n].Replace("\"", "").Split('/');
                            // Example: "00008400/Text" gives "8400". A non-numeric value is kept
                            // raw by the catch.
                            buchung.AltGegenkonto = Convert.ToInt64(GKto[0]).ToString();
                            // The old counter-account is kept in free field 1 because GEGENKONTO
                            // is replaced below.
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;

                        }
                        catch (Exception ex)
                        {
                            buchung.AltGegenkonto = pathPerm[n].Replace("\"", "");
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_DAT", out n))
                    {
                        // The date is parsed with the current culture. An unparsable date throws
                        // into the row error handler.
                        buchung.BUCHUNGSDATUMTAG = pathPerm[n].Replace("\"", "");
                        // The fiscal-year month is worked out from Wj_Beginn and the booking date.
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_DAT", out n))
                    {
                        buchung.BELEGDATUM = pathPerm[n].Replace("\"", "");
                        // Convert.ToDateTime uses the current culture. The receipt date is checked
                        // against the booking date and the fiscal year.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_NR", out n))
                    {
                        buchung.BELEGNR = pathPerm[n].Replace("\"", "");
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGNUMMER2", out n))
                    {
                        buchung.BELEGNR2 = pathPerm[n].Replace("\"", "");
                    }

                    // An empty amount leaves the value at its default.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLL", out n))
                    {
                        if (!String.IsNullOrEmpty(pathPerm[n].Replace("\"", "")))
                        {
                            // The text is converted with the current culture, so a value such as
                            // "1.234,56" needs a culture that uses a decimal comma.
                            buchung.BetragSoll = Convert.ToDouble(pathPerm[n].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("HABEN", out n))
                    {
                        if (!String.IsNullOrEmpty(pathPerm[n].Replace("\"", "")))
                        {
                            buchung.BetragHaben = Convert.ToDouble(pathPerm[n].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SALDO_S_H", out n))
                    {
                        if (!String.IsNullOrEmpty(pathPerm[n].Replace("\"", "")))
                        {
                            // BETRAG holds the balance from SALDO_S_H. The opening-balance branch
                            // below copies it.
                            buchung.BETRAG = Convert.ToDouble(pathPerm[n].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("WAEHRUNG", out n))
                    {
                        buchung.WAEHRUNGSID = pathPerm[n].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_TEXT", out n))
                    {
                        // ";" becomes "-" so the text cannot add a column in semicolon-separated
                        // output.
                        buchung.BUCHUNGSTEXT = pathPerm[n].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SATZ", out n))
                    {
                        buchung.BU_FREIESFELD2 = pathPerm[n].Replace("\"", "");

                        if (buchung.BU_FREIESFELD2.StartsWith("0"))
                        {
                            // A rate that starts with "0" loses every "0" and every comma, so
                            // "0,19" becomes "19". Any other zero in the value is removed as well.
                            buchung.BU_FREIESFELD2 = buchung.BU_FREIESFELD2.Replace("0", string.Empty).Replace(",", string.Empty);
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_BETRAG", out n))
                    {
                        buchung.BU_FREIESFELD3 = pathPerm[n].Replace("\"", "");

                        if (buchung.BU_FREIESFELD3.StartsWith("0") && Double.TryParse(buchung.BU_FREIESFELD3, out Double ustBetrag) && ustBetrag == 0)
                        {
                            // A zero amount such as "0,00" loses all zeros and commas and so
                            // becomes empty. Other amounts, such as "0,95", stay as they are.
                            buchung.BU_FREIESFELD3 = buchung.BU_FREIESFELD3.Replace("0", string.Empty).Replace(",", string.Empty);
                        }

                    }
                   
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USTKONTO_NR", out n))
                    {
                        // An empty tax-account column leaves BU_FREIESFELD4 unset.
                        if (!string.IsNullOrEmpty(pathPerm[n].Replace("\"", "")))
                        {
                            try
                            { 
                                string[] UStKo = pathPerm[n].Replace("\"", "").Split('/');
                                // Example: "00001776/Text" gives "1776". A non-numeric value is
                                // kept raw by the catch.
                                buchung.BU_FREIESFELD4 = Convert.ToInt64(UStKo[0]).ToString();

                                if (buchung.BU_FREIESFELD4.StartsWith("0"))
                                {
                                    // Convert.ToInt64 has already dropped leading zeros, so this
                                    // only changes a value that is itself "0" or that still begins
                                    // with zero. Every "0" in such a value is removed, not just
                                    // the leading one.
                                    buchung.BU_FREIESFELD4 = buchung.BU_FREIESFELD4.Replace("0", string.Empty);
                                }

                            }
                            catch (Exception ex)
                            {
                                buchung.BU_FREIESFELD4 = pathPerm[n].Replace("\"", "");
                            }
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EB_SCHL", out n))
                    {
                        buchung.KennungEB = pathPerm[n].Replace("\"", "");

                        // An "x" in EB_SCHL marks an opening balance. It takes its amount from
                        // BETRAG, which SALDO_S_H set above, so that field must be read before
                        // this one. Soll and Haben are zeroed so the amount is not counted twice.
                        if (buchung.KennungEB.ToLower() == "x")
                        {
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSoll = 0;
                            buchung.BetragHaben = 0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_ID", out n))
                    {
                        // Spaces, hyphens and dots are removed, as in the master VAT IDs.
                        buchung.BUCH_USTID = pathPerm[n].Replace("\"", "").Replace(" ", string.Empty);
                        buchung.BUCH_USTID = buchung.BUCH_USTID.Replace("-", string.Empty).Replace(".", string.Empty);
                    }

                    // The sort key is a string concatenation of the record number and the receipt
                    // number, not a sum.
                    buchung.SortNumber = buchung.Buchungssatznummer + buchung.BELEGNR;

                    // Key "7" rows get the balance-carryforward counter-account that fits the
                    // account's range: nominal below the nominal upper bound, then the customer
                    // range, and everything else as supplier. All other rows become key "4"
                    // against the clearing account, which matches Aufbereitungsart
                    // "Verrechnungskonto".
                    if (buchung.BUCHUNGSSL == "7")
                    {
                        // KONTO must be numeric here. Ermitteln_Konto returned it via ToString,
                        // and a non-numeric value throws into the row error handler.
                        if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Example with a nominal bound of 9999 and a customer range of 10000
                            // to 69999: KONTO 1200 gets Neu_Skr_Sv_Sach, 12345 gets
                            // Neu_Skr_Sv_Deb, and 70001 gets Neu_Skr_Sv_Kred.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            // A KONTO above the nominal bound but below the customer start also
                            // ends up here with the supplier account.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                    }
                    else
                    {
                        // Whatever BUCHUNGSSL held is replaced by "4", and the clearing account
                        // becomes the counter-account.
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    // Rows are appended in file order, and this method does not sort ListeBuchung.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // OK skips the row. Any other answer stops the journal import and keeps the
                    // rows already added.
                    if (buchung.ErrorResult(ex, Zeilennummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            listePath.Clear();
        }
    }
}
