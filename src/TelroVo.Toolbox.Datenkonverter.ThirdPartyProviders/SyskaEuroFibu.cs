/*
 * Recognizes a tab-separated tax-audit export by its file names, derives the client's master data
 * and fiscal year from it, and converts its accounts, customers, suppliers, postings and balances
 * into the target chart of accounts. MandantenstammAusWirtschaftsjahr fills one Mandantenstamm
 * from three sources: stamm.txt, the year in the s2 file name, and the account lengths in the d2
 * and k2 files. DatenEinlesen picks the data files and rebuilds the column dictionaries from
 * index.xml. Only then does it run the readers, which find every column by name in those
 * dictionaries. All results go into the shared ThirdPartyProvidersImport, and every file is
 * decoded with the encoding property.
 */
using Microsoft.VisualBasic.FileIO;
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
    /// Implements IThirdPartyProvider. The many constant bool properties tell the caller which
    /// options and data areas this provider supports. The class keeps no state of its own besides
    /// its settable auto-properties, so the methods share data only through their parameters and
    /// through ThirdPartyProvidersImport.
    /// </summary>
    class SyskaEuroFibu : IThirdPartyProvider
    {
        #region Interface-Implementierung Erkennung vom Provider
        public string Aufbereitungsart
        {
            get
            {
                return "BSL 4";
            }
        }


        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Controlling and tax-key handling are reported as unsupported. These getters are
        /// constants, so no setting can switch them on.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// The asset-ledger and open-item-list areas are disabled and unchecked. Customers,
        /// suppliers, postings, client, general-ledger accounts and balance lists are enabled and
        /// checked. Each Enabled/Checked pair is a fixed constant.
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

        public bool chk_Mandant_Enabled { get { return true; } }

        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }

        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }

        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return true; } }

        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// Document preparation and free fields are off, while skipKonten_Standard reports true.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }

        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// All prefix options are off: replacing and prepending are neither checked nor enabled,
        /// and both prefix values are zero.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }


        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Code page 1252 decodes stamm.txt, the lookups in the s2, d2 and k2 files, and every file
        /// passed to PrepareData_LF. Because the property is settable, a caller can swap the
        /// encoding before any read.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);


        /// <summary>
        /// The class does not override ToString, so this yields the namespace-qualified type name.
        /// The master-data step keeps only the part after the last dot as the provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }

        /// <summary>
        /// Needs all four markers among the given paths: a file named exactly stamm.txt, one named
        /// exactly index.xml, any file name containing b2 and any file name containing s2, all
        /// compared in lower case. Example: {stamm.txt, index.xml, b2023.txt, s2023.txt} returns
        /// true, and the same set without index.xml returns false. Only the file name is inspected,
        /// never the file contents.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string dateiname_stamm = "stamm.txt";
            string dateiname_buchungen = "b2";
            string dateiname_saldenliste = "s2";
            string dateiname_index = "index.xml";
            bool flag_stamm = false;
            bool flag_buchungen = false;
            bool flag_saldenliste = false;
            bool flag_index = false;

            foreach (string file in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(file);
                if (fi.Name.ToLower().Equals(dateiname_stamm))
                    flag_stamm = true;
                if (fi.Name.ToLower().Contains(dateiname_buchungen))
                    flag_buchungen = true;
                if (fi.Name.ToLower().Contains(dateiname_saldenliste))
                    flag_saldenliste = true;
                if (fi.Name.ToLower().Equals(dateiname_index))
                    flag_index = true;
            }
            return flag_stamm && flag_buchungen && flag_saldenliste && flag_index;
        }

        /// <summary>
        /// Builds a new one-element list on every call; SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> EmbeddedProvider = new List<string>();
            EmbeddedProvider.Add("SyskaEuroFibu");
            return EmbeddedProvider;
        }

        /// <summary>
        /// Returns true only for an exact, case-sensitive match with the single embedded name. Any
        /// other string, including null, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool flag = false;
            foreach (string s in EmbeddedProvider())
            {
                if (s == ProviderName)
                {
                    flag = true;
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Produces a one-element list with the detected master data, and its Result flag tells the
        /// caller whether detection succeeded. The steps run in a fixed order: the optional manual
        /// check, the multi-year stop, then the year and the stamm.txt fields. After that come the
        /// special account numbers from the s2 file, the person-account lengths from d2 and k2, and
        /// finally the saved-data file dtb_mandant2.csv.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstamms = new List<Mandantenstamm>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Only the exact string manuell runs the analysis. Any other detection mode marks the
            // record successful and goes straight to file detection.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else
                mandantenstamm.Result = true;

            if (!mandantenstamm.Result)
            {
                // After a failed check, the error dialog decides what happens. OK returns the
                // failed record at once. Any other answer falls through to the saved-data lookup
                // at the end, so the record is still returned with Result false.
                if (analyse.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandantenstamms.Add(mandantenstamm);
                    return mandantenstamms;
                }
            }
            else
            {
                List<string> FoundPath;
                List<string> ListVerzeichnisssePattern;

                // MehrereJahreGefunden and ListNeuesVerzeichnis are state left on analyse by the
                // manual check. When several years were split into separate folders, the user is
                // shown those folders. An empty client number with Result false then ends this
                // run, so that a single-year folder can be chosen.
                if (analyse.MehrereJahreGefunden)
                {
                    ListVerzeichnisssePattern = analyse.ListNeuesVerzeichnis;
                    string liste = string.Empty;
                    foreach (string s in ListVerzeichnisssePattern)
                    {
                        liste = liste + s + "\r\n";
                    }
                    MessageBox.Show("Die Jahre wurden im Ordner \r\n\r\n" + liste + "\r\naufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstamms.Add(mandantenstamm);
                    return mandantenstamms;
                }
                else
                {
                    FileInfo fi;
                    FoundPath = new List<string>();
                    // The year comes from the first s2*.txt found anywhere below PathZeitraum, by
                    // deleting every lowercase s and the .txt ending. Example: s2023.txt becomes
                    // 2023. If no such file exists, Jahr stays unset and the fiscal-year dates are
                    // not computed.
                    string pattern = "s2*.txt".ToLower();
                    FoundPath = System.IO.Directory.EnumerateFiles(PathZeitraum, pattern, System.IO.SearchOption.AllDirectories).ToList();
                    if (FoundPath.Count() > 0)
                    {
                        fi = new FileInfo(FoundPath.FirstOrDefault());
                        mandantenstamm.Jahr = fi.Name.Replace("s", string.Empty).Replace(".txt", string.Empty);
                    }
                    List<string> ListMandantenstamm = new List<string>();
                    List<string> ziz1 = new List<string>();
                    try
                    {
                        // Only the first stamm.txt found in the tree is read. fi now points at
                        // that file, and its folder later becomes PathOriginalFibu. A missing
                        // stamm.txt leaves every stamm-based field empty without any message.
                        ziz1 = System.IO.Directory.EnumerateFiles(PathZeitraum, "stamm.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (ziz1.Count() > 0)
                        {
                            fi = new FileInfo(ziz1.FirstOrDefault());
                            ListMandantenstamm = File.ReadAllLines(ziz1.FirstOrDefault(), encoding).ToList();
                            string geschftsjahresbeginn = string.Empty;
                            foreach (string line in ListMandantenstamm)
                            {
                                string[] fields;
                                string[] strParts;
                                // Each line is parsed on its own as one tab-delimited record. The
                                // first attempt honours quoted fields; if that throws, the same
                                // line is parsed again with quote handling off. If the second
                                // attempt also throws, the exception leaves the line loop and
                                // reaches the outer handler for the whole stamm step.
                                var textReader = new StringReader(line);
                                try
                                {
                                    using (var csvReader = new TextFieldParser(textReader))
                                    {
                                        csvReader.Delimiters = new string[] { "\t" };
                                        csvReader.TextFieldType = FieldType.Delimited;
                                        csvReader.HasFieldsEnclosedInQuotes = true;
                                        fields = csvReader.ReadFields();
                                        csvReader.Dispose();
                                        textReader.Dispose();
                                        textReader = null;
                                    }
                                }
                                catch (Exception)
                                {
                                    textReader = new StringReader(line);
                                    using (var csvReader = new TextFieldParser(textReader))
                                    {
                                        csvReader.Delimiters = new string[] { "\t" };
                                        csvReader.TextFieldType = FieldType.Delimited;
                                        // false sollte erkennen, wenn wie hier keine Anführungszeichen stehen. Ansonsten schmeißt er die Exception MalformedLineException
                                        csvReader.HasFieldsEnclosedInQuotes = false;
                                        fields = csvReader.ReadFields();
                                        csvReader.Dispose();
                                        textReader.Dispose();
                                        textReader = null;
                                    }
                                }
                                try
                                {
                                    // Lines are key/value pairs: the first field names the item
                                    // and the second holds its value, with quotes removed. Unknown
                                    // keys are ignored. A line with only one field throws on
                                    // fields[1], which just shows a message before the loop moves
                                    // on to the next line.
                                    if (fields[0].Equals("Mandant-Name"))
                                    {
                                        mandantenstamm.Kurzbezeichnung = fields[1].Replace("\"", "");
                                        // The short name also serves as Name1.
                                        mandantenstamm.Name1 = mandantenstamm.Kurzbezeichnung;
                                    }
                                    else if (fields[0].Equals("Mandant-Strasse"))
                                        mandantenstamm.Strasse = fields[1].Replace("\"", "");
                                    else if (fields[0].Equals("Mandant-PLZ/Ort"))
                                    {
                                        // The value is split on single spaces, and exactly three
                                        // parts are read as postal code, separator and town.
                                        // Example: 12345 - Town gives Plz 12345 and Ort Town. Any
                                        // other count, such as 12345 Town, puts the whole value
                                        // into Ort and leaves Plz unset.
                                        strParts = fields[1].Split(' ');
                                        if (strParts.Count() == 3)
                                        {
                                            mandantenstamm.Plz = strParts[0];
                                            mandantenstamm.Ort = strParts[2];
                                        }
                                        else
                                            mandantenstamm.Ort = fields[1].Replace("\"", "");
                                    }
                                    else if (fields[0].Equals("Mandant-UStID"))
                                        mandantenstamm.UstID = fields[1].Replace("\"", "");
                                    else if (fields[0].Equals("Mandant-Steuernummer"))
                                        mandantenstamm.SteuerNummer = fields[1].Replace("\"", "");
                                    else if (fields[0].Equals("Versteuerung"))
                                    {
                                        // Maps the taxation type onto soll or ist, and onto
                                        // unbekannt for any other text, including an empty value.
                                        switch (fields[1].Replace("\"", ""))
                                        {
                                            case "Sollversteuerung":
                                                mandantenstamm.VersteuerungsArt = "soll";
                                                break;

                                            case "Istversteuerung":
                                                mandantenstamm.VersteuerungsArt = "ist";
                                                break;

                                            default:
                                                mandantenstamm.VersteuerungsArt = "unbekannt";
                                                break;
                                        }
                                    }
                                    else if (fields[0].Equals("Geschäftsjahresbeginn"))
                                    {
                                        // The fiscal-year start month is only remembered here. It
                                        // is turned into dates after all lines are read, because
                                        // the year comes from the file name rather than from
                                        // stamm.txt.
                                        geschftsjahresbeginn = fields[1].Replace("\"", "");
                                    }
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(ex.Message);
                                }
                            }
                            // The dates are built only when Jahr parses as an integer, and year
                            // then holds that value for the end date. Dates are day.month.year
                            // strings, and the end falls in the following year for every month
                            // except January. Example: Jahr 2023 and April give WjBeginn
                            // 01.04.2023 and WjEnde 31.03.2024. Month names without a case fall to
                            // default and leave both dates unset.
                            if (int.TryParse(mandantenstamm.Jahr, out int year) & geschftsjahresbeginn != null)
                            {
                                switch (geschftsjahresbeginn)
                                {
                                    case "Januar":
                                        mandantenstamm.WjBeginn = "01.01." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.12." + mandantenstamm.Jahr;
                                        break;

                                    case "Februar":
                                        mandantenstamm.WjBeginn = "01.02." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.01." + (year + 1);
                                        break;

                                    case "März":
                                        mandantenstamm.WjBeginn = "01.03." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = DateTime.DaysInMonth(year + 1, 2) + ".02." + (year + 1);
                                        break;

                                    case "April":
                                        mandantenstamm.WjBeginn = "01.04." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.03." + (year + 1);
                                        break;

                                    case "Mai":
                                        mandantenstamm.WjBeginn = "01.05." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "30.04." + (year + 1);
                                        break;

                                    case "Juni":
                                        mandantenstamm.WjBeginn = "01.06." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.05." + (year + 1);
                                        break;

                                    case "Juli":
                                        mandantenstamm.WjBeginn = "01.07." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "30.06." + (year + 1);
                                        break;

                                    case "August":
                                        mandantenstamm.WjBeginn = "01.08." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.07." + (year + 1);
                                        break;

                                    case "September":
                                        mandantenstamm.WjBeginn = "01.09." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.08." + (year + 1);
                                        break;

                                    case "Oktober":
                                        mandantenstamm.WjBeginn = "01.10." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "30.09." + (year + 1);
                                        break;

                                    case "November":
                                        mandantenstamm.WjBeginn = "01.11." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "31.10." + (year + 1);
                                        break;

                                    case "Dezember":
                                        mandantenstamm.WjBeginn = "01.12." + mandantenstamm.Jahr;
                                        mandantenstamm.WjEnde = "30.11." + (year + 1);
                                        break;

                                    default:
                                        break;
                                }
                            }

                            // These three values are set only when a stamm.txt was found.
                            // Otherwise Result keeps whatever value the check above gave it.
                            mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure while reading stamm.txt replaces the record with an empty
                        // one, dropping the year, dates and address already collected. The length
                        // detection below then works on that empty record.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        mandantenstamm = new Mandantenstamm();
                    }

                    // Beginn Ermittlung Debitoren-/Kreditorenlänge

                    try
                    {
                        // This second phase finds well-known accounts by their names in the s2
                        // file and measures the lengths of the person-account numbers. Any
                        // exception here is shown by the handler further down. That skips every
                        // remaining step of this block, including the length check and its early
                        // return.
                        List<string> ListSachkontenstamm = new List<string>();
                        List<string> ListDebitorenstamm = new List<string>();
                        List<string> ListKreditorenstamm = new List<string>();
                        List<int> PDebitorenlength = new List<int>();
                        List<int> PKreditorenlength = new List<int>();
                        List<int> PPersoneneLength = new List<int>();
                        // In the s2 file the account number is column 0 and the account name is
                        // column 1. Each search starts at row 1 to skip the header.
                        int col_KtoNr1 = 1;
                        int col_KtoNr2 = 0;
                        string bank1 = string.Empty,
                               forderungen = string.Empty,
                               geldtransit = string.Empty,
                               kasse = string.Empty,
                               edv = string.Empty,
                               svkto = string.Empty,
                               verbindl = string.Empty;
                        string lookFor;

                        ListSachkontenstamm = System.IO.Directory.EnumerateFiles(PathZeitraum, "s2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (ListSachkontenstamm.Count > 0)
                        {
                            lookFor = "bank 1";
                            // The s2 file is read again into ListMandantenstamm, which serves as
                            // the line buffer for every file in this block.
                            ListMandantenstamm = File.ReadAllLines(ListSachkontenstamm[0], encoding).ToList();
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                // Each lookup takes the first row whose name, lowercased and
                                // without quotes, starts with the search text. It then turns that
                                // row's number into Int64 and back, which drops leading zeros;
                                // example: 00012000 becomes 12000. A name that never matches
                                // leaves the value empty. A non-numeric number, or a row with
                                // fewer than two fields, throws and ends the whole block.
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    bank1 = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    bank1 = Convert.ToString(Convert.ToInt64(bank1));
                                    break;
                                }
                            }

                            // The same pattern repeats for the remaining names. The search texts
                            // are prefixes, so forderun matches any name beginning with those
                            // letters, and verbind. requires the trailing dot.
                            lookFor = "forderun";
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    forderungen = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    forderungen = Convert.ToString(Convert.ToInt64(forderungen));
                                    break;
                                }
                            }

                            lookFor = "geldtransit";
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    geldtransit = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                    break;
                                }
                            }

                            lookFor = "kasse";
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    kasse = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    kasse = Convert.ToString(Convert.ToInt64(kasse));
                                    break;
                                }
                            }

                            //Beginn EDV
                            lookFor = "edv";
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    edv = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    edv = Convert.ToString(Convert.ToInt64(edv));
                                    break;
                                }
                            }
                            //Ende EDV

                            lookFor = "svkto";
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    svkto = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    svkto = Convert.ToString(Convert.ToInt64(svkto));
                                    break;
                                }
                            }

                            lookFor = "verbind.";
                            for (int i = 1; i < ListMandantenstamm.Count; i++)
                            {
                                if (ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr1).Replace("\"", string.Empty).ToLower().StartsWith(lookFor))
                                {
                                    verbindl = ListMandantenstamm[i].Split('\t').ElementAt(col_KtoNr2).Replace("\"", string.Empty);
                                    verbindl = Convert.ToString(Convert.ToInt64(verbindl));
                                    break;
                                }
                            }

                            // The record is passed both as the target and as an argument, together
                            // with the seven numbers found, each of which is empty when its name
                            // was missing.
                            mandantenstamm.SkrParameter(mandantenstamm, bank1, forderungen, geldtransit, kasse, edv, svkto, verbindl);
                        }

                        // Person-account lengths are measured on column 0 of the first d2*.txt and
                        // k2*.txt, skipping the header. A number that parses as double is
                        // reformatted first, so leading zeros do not count; example: 0010001 has
                        // length 5. A non-numeric number is measured as it stands, and every
                        // length is also added to PPersoneneLength.
                        ListDebitorenstamm = System.IO.Directory.EnumerateFiles(PathZeitraum, "d2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (ListDebitorenstamm.Count > 0)
                        {
                            ListMandantenstamm = File.ReadAllLines(ListDebitorenstamm[0], encoding).ToList();
                            foreach (string line in ListMandantenstamm.Skip(1))
                            {
                                string DKtoNr = line.Split('\t').ElementAt(0).Replace("\"", string.Empty);
                                if (double.TryParse(DKtoNr, out double dKtoNr))
                                    DKtoNr = dKtoNr.ToString();
                                PKreditorenlength.Add(DKtoNr.Length);
                                PPersoneneLength.Add(DKtoNr.Length);
                            }
                        }
                        ListKreditorenstamm = System.IO.Directory.EnumerateFiles(PathZeitraum, "k2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (ListKreditorenstamm.Count > 0)
                        {
                            ListMandantenstamm = File.ReadAllLines(ListKreditorenstamm[0], encoding).ToList();
                            foreach (string line in ListMandantenstamm.Skip(1))
                            {
                                string KKtoNr = line.Split('\t').ElementAt(0).Replace("\"", string.Empty);
                                if (double.TryParse(KKtoNr, out double kKtoNr))
                                    KKtoNr = kKtoNr.ToString();
                                PDebitorenlength.Add(KKtoNr.Length);
                                PPersoneneLength.Add(KKtoNr.Length);
                            }
                        }

                        // Personen_Laengen receives the three length lists in the order shown and
                        // may clear Result. In that case the record is returned at once with an
                        // empty client number, skipping the saved-data lookup.
                        mandantenstamm.Personen_Laengen(mandantenstamm, PKreditorenlength, PDebitorenlength, PPersoneneLength);
                        if (!mandantenstamm.Result)
                        {
                            mandantenstamm.Mandantennummer = string.Empty;
                            mandantenstamms.Add(mandantenstamm);
                            return mandantenstamms;
                        }
                        PKreditorenlength.Clear();
                        PDebitorenlength.Clear();
                        PPersoneneLength.Clear();
                        ListKreditorenstamm.Clear();
                        ListDebitorenstamm.Clear();
                        ListSachkontenstamm.Clear();
                        ListMandantenstamm.Clear();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }

                    // Ende Ermittlung Debitoren-/Kreditorenlänge
                    ListMandantenstamm.Clear();
                    FoundPath.Clear();
                }
            }
            // This is reached by every path that did not return early, including a declined error
            // dialog. The search covers all subfolders for an exact file name, and
            // MandantenstammGespeichert gets the current record together with every path found.
            List<string> dtb_mandant = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (dtb_mandant.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, dtb_mandant);
            }
            mandantenstamms.Add(mandantenstamm);
            return mandantenstamms;
        }

        /// <summary>
        /// Runs the actual conversion. It picks one file per data area, registers a skip account
        /// for target chart 45 and rebuilds the column dictionaries. It then calls the readers in a
        /// fixed order: accounts, customers, suppliers, postings, balances. Every reader depends on
        /// DatenfelderErmitteln having run first, because each column is looked up by name in the
        /// dictionaries it builds.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            FileInfo fileInfo;
            string path_sach = string.Empty,
                   path_deb = string.Empty,
                   path_kred = string.Empty,
                   path_buch = string.Empty,
                   path_sald = string.Empty;

            // Start Default Pfade ermitteln
            foreach (string datei in System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                // Every .txt file below Path_Import is classified by its lowercase name prefix,
                // and when several files share a prefix, the one enumerated last wins. A path is
                // kept only when its area is checked in faktoren, so an unchecked area never
                // reaches its reader. A sald2 file never collides with the s2 test, because sald2
                // does not start with s2.
                fileInfo = new FileInfo(datei);
                string dateiname = fileInfo.Name.ToLower();
                if (dateiname.StartsWith("s2"))
                {
                    if (faktoren.Chk_Sachkonten) path_sach = fileInfo.FullName;
                }
                else if (dateiname.StartsWith("d2"))
                {
                    if (faktoren.Chk_Debitoren) path_deb = fileInfo.FullName;
                }
                else if (dateiname.StartsWith("k2"))
                {
                    if (faktoren.Chk_Kreditoren) path_kred = fileInfo.FullName;
                }
                else if (dateiname.StartsWith("b2"))
                {
                    if (faktoren.Chk_Buchungen) path_buch = fileInfo.FullName;
                }
                else if (dateiname.StartsWith("sald2"))
                {
                    if (faktoren.Chk_Saldenlisten) path_sald = fileInfo.FullName;
                }
            }

            // For target chart 45 only, the number 9000 is padded to the old general-ledger length
            // and entered into dictSkipkonten. Lengths 4 to 15 give multipliers 1 to 100000000000,
            // so length 4 yields 9000 and length 6 yields 900000. Any other length leaves the
            // multiplier at 0, which registers the key 0. The ContainsKey guard keeps a repeated
            // run from throwing on a duplicate key.
            if (faktoren.Skr_Neu == "45")
            {
                long Muliplikator = 0;
                if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
                {
                    Muliplikator = 1;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
                {
                    Muliplikator = 10;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
                {
                    Muliplikator = 100;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
                {
                    Muliplikator = 1000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
                {
                    Muliplikator = 10000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
                {
                    Muliplikator = 100000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
                {
                    Muliplikator = 1000000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
                {
                    Muliplikator = 10000000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
                {
                    Muliplikator = 100000000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
                {
                    Muliplikator = 1000000000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
                {
                    Muliplikator = 10000000000;
                }
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
                {
                    Muliplikator = 100000000000;
                }

                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(Muliplikator * 9000)))
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(Muliplikator * 9000), 0);
            }
            // Must run before any reader, because it replaces all five column dictionaries. This
            // keeps indices from an earlier import from ever being used.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (!string.IsNullOrEmpty(path_sach))
            {
                Sachkontenstamm(path_sach, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_deb))
            {
                Debitorenstamm(path_deb, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kred))
            {
                Kreditorenstamm(path_kred, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_buch))
            {
                Buchungen(path_buch, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // A missing balance list is reported as an error. It does not undo anything, since the
            // other readers have already finished by this point.
            if (!string.IsNullOrEmpty(path_sald))
            {
                Saldenliste(path_sald, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Reads index.xml and handles each Table under Media whose URL starts with s2, d2, k2, b2
        /// or sald2. For each such table, every column Name under VariableLength is mapped to its
        /// position. Example: children named Kontonummer, Name and Strasse give 0, 1 and 2. A child
        /// without a Name element is skipped without advancing the counter. A repeated name keeps
        /// its first index, while the counter still advances.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            string dateiname_index = "index.xml";

            List<string> FoundPath = new List<string>();
            FoundPath = System.IO.Directory.EnumerateFiles(faktoren.Path_Import, dateiname_index.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            // If no index.xml exists anywhere below Path_Import, no message appears and all five
            // dictionaries stay empty, so every reader skips all of its rows.
            if (FoundPath.Count > 0)
            {
                // Only the first index.xml found is used. The DirectoryInfo is built from the file
                // path itself, so FullName is that file's path and File.Exists tests the file.
                DirectoryInfo path = new DirectoryInfo(FoundPath.First());
                if (File.Exists(Path.Combine(path.FullName)))
                {
                    XmlDocument xd = new XmlDocument();
                    try
                    {
                        xd.Load(Path.Combine(path.FullName));
                        // The XPath //Media//Table matches Table elements at any depth below any
                        // Media element.
                        foreach (XmlNode nn in xd.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table without a URL element throws here. Only the outer handler
                            // catches this, which reports a faulty index.xml and stops reading the
                            // remaining tables. The five URL tests are separate ifs, but their
                            // prefixes can never match the same URL.
                            if ((nn.SelectSingleNode("URL").InnerText ?? string.Empty).ToLower().StartsWith("s2"))
                            {
                                // Sachkonten erkennen
                                XmlNode xxx = nn.SelectSingleNode("VariableLength");
                                // A missing VariableLength element throws on ChildNodes. The catch
                                // moves on to the next Table and leaves this dictionary without
                                // entries from that table.
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode Feldname in xxx.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = Feldname.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, zaehler);
                                        }
                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((nn.SelectSingleNode("URL").InnerText ?? string.Empty).ToLower().StartsWith("d2"))
                            {
                                // Debitoren erkennen
                                XmlNode xxx = nn.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode Feldname in xxx.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = Feldname.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, zaehler);
                                        }
                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((nn.SelectSingleNode("URL").InnerText ?? string.Empty).ToLower().StartsWith("k2"))
                            {
                                // Kreditoren erkennen
                                XmlNode xxx = nn.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode Feldname in xxx.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = Feldname.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, zaehler);
                                        }
                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((nn.SelectSingleNode("URL").InnerText ?? string.Empty).ToLower().StartsWith("b2"))
                            {
                                //Buchungsdatan Erkennen
                                XmlNode xxx = nn.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode Feldname in xxx.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = Feldname.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, zaehler);
                                        }
                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((nn.SelectSingleNode("URL").InnerText ?? string.Empty).ToLower().StartsWith("sald2"))
                            {
                                //Saldenliste Erkennen
                                XmlNode xxx = nn.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode Feldname in xxx.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = Feldname.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, zaehler);
                                        }
                                        zaehler++;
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
                        // Shown when index.xml cannot be loaded or a Table lacks a URL element.
                        // DatenEinlesen carries on after this message, and any reader whose
                        // dictionary lacks Kontonummer skips every row.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                FoundPath.Clear();
            }
        }

        /// <summary>
        /// Converts the customer file into ListeStammDebitoren. PrepareData_LF splits the rows on
        /// tabs, and the header row is skipped. A row is kept only if its Kontonummer converts to a
        /// number inside the target customer range. Name, address, contact and tax fields are
        /// copied only when their column exists in Dict_Debitoren.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            //beginne bei 1 um die Titelzeile zu ignorieren
            int ZaehlerDebitoren = 0;
            foreach (string[] arrLine in lines.Skip(1))
            {
                Personenkonto personenkonto = new Personenkonto();
                ZaehlerDebitoren++;
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Kontonummer", out int index))
                    {
                        // Quotes are stripped and the optional prefix is prepended. A numeric
                        // value is then reformatted to drop leading zeros before conversion;
                        // example: 010001 becomes 10001.
                        personenkonto.AltKonto = arrLine[index].Replace("\"", "");
                        if (faktoren.Praefix_Personen_Voranstellen)
                            personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;
                        if (double.TryParse(personenkonto.AltKonto, out double DKtoNr))
                            personenkonto.AltKonto = DKtoNr.ToString();
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        // A converted number that is not numeric is listed as rejected when no
                        // chart change is active. With KrWechselAktiv the row is dropped silently.
                        if (!double.TryParse(personenkonto.KONTO, out double checkKonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                                continue;
                        }

                        // A multiplier above 1 scales the number; example: 10001 times 10 gives
                        // 100010. The result must lie within Neu_Skr_Von_Debitoren to
                        // Neu_Skr_Bis_Debitoren, otherwise Error_Multiplizieren asks the user. OK
                        // lists the account and continues, while any other answer ends the read
                        // early and leaves the list unsorted with the rows added so far.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else continue;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out index))
                    {
                        personenkonto.KURZBEZ = arrLine[index].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = arrLine[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out index))
                        personenkonto.STRASSE = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out index))
                        personenkonto.PLZ = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out index))
                        personenkonto.ORT = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Land", out index))
                    {
                        // LAND replaces every DE with D, case-sensitively, while LandIsoCode is
                        // set only for a two-character value. Example: DE gives LAND D and
                        // LandIsoCode DE. Deutschland stays unchanged and gets no ISO code.
                        personenkonto.LAND = arrLine[index].Replace("\"", "").Replace("DE", "D");
                        if (arrLine[index].Replace("\"", "").Length == 2)
                            personenkonto.LandIsoCode = arrLine[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefon", out index))
                        personenkonto.TELEFON1 = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Fax", out index))
                        personenkonto.TELEFAX = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Emailadresse", out index))
                        personenkonto.EMAIL = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Steuernummer", out index))
                        personenkonto.STEUERNUMMER = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIDNummer", out index))
                        personenkonto.USTID = arrLine[index].Replace("\"", "");
                    personenkonto.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception exception)
                {
                    // ErrorResult reports the data-row counter, which is 1 for the first row after
                    // the header. Any answer but OK ends the read without sorting.
                    if (personenkonto.ErrorResult(exception, ZaehlerDebitoren).ToString() != DialogResult.OK.ToString())
                        return;
                }
            }
            lines.Clear();
            try
            {
                // Sorts by numeric KONTO. If any KONTO does not parse as Int64, the exception is
                // swallowed and the list keeps insertion order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Mirrors Debitorenstamm for the supplier file, with the same conversion, rejection and
        /// range-dialog rules. The columns come from Dict_Kreditoren, and the range is
        /// Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren. Accounts are typed K and collected in
        /// ListeStammKreditoren.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            //beginne bei 1 um die Titelzeile zu ignorieren
            int ZaehlerKreditoren = 0;
            foreach (string[] arrLine in lines.Skip(1))
            {
                Personenkonto personenkonto = new Personenkonto();
                ZaehlerKreditoren++;
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Kontonummer", out int index))
                    {
                        personenkonto.AltKonto = arrLine[index].Replace("\"", "");
                        if (faktoren.Praefix_Personen_Voranstellen)
                            personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;

                        if (double.TryParse(personenkonto.AltKonto, out double DKtoNr))
                            personenkonto.AltKonto = DKtoNr.ToString();
                        // Supplier numbers go through the same Konverter_Konto_Personenkonten as
                        // customer numbers; the account type is only set at the end of the row.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(personenkonto.KONTO, out double checkKonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                                continue;
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);

                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else continue;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out index))
                    {
                        personenkonto.KURZBEZ = arrLine[index].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = arrLine[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out index))
                        personenkonto.STRASSE = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out index))
                        personenkonto.PLZ = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out index))
                        personenkonto.ORT = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Land", out index))
                    {
                        personenkonto.LAND = arrLine[index].Replace("\"", "").Replace("DE", "D");
                        if (arrLine[index].Replace("\"", "").Length == 2)
                            personenkonto.LandIsoCode = arrLine[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefon", out index))
                        personenkonto.TELEFON1 = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Fax", out index))
                        personenkonto.TELEFAX = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Emailadresse", out index))
                        personenkonto.EMAIL = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Steuernummer", out index))
                        personenkonto.STEUERNUMMER = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIDNummer", out index))
                        personenkonto.USTID = arrLine[index].Replace("\"", "");
                    personenkonto.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception exception)
                {
                    if (personenkonto.ErrorResult(exception, ZaehlerKreditoren).ToString() != DialogResult.OK.ToString())
                        return;
                }
            }
            lines.Clear();

            // This sort has no handler, unlike the customer read. A KONTO that does not parse as
            // Int64 therefore throws out of this method and out of DatenEinlesen.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Converts the general-ledger file into ListeStammSachkonten using
        /// Konverter_Konto_Sachkonten. Non-numeric results are rejected or dropped as in the person
        /// reads. A result of exactly 0 is always dropped without a hint.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            //beginne bei 1 um die Titelzeile zu ignorieren
            int zal = 0;
            foreach (string[] arrLine in lines.Skip(1))
            {
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                zal++;
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontonummer", out int index))
                    {
                        // Quotes are stripped and a numeric number is reformatted to drop leading
                        // zeros. No prefix is prepended for general-ledger accounts.
                        sachkonto.AltKonto = arrLine[index].Replace("\"", "");

                        if (double.TryParse(sachkonto.AltKonto, out double DKtoNr))
                            sachkonto.AltKonto = DKtoNr.ToString();
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(sachkonto.KONTO, out double checkKonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else continue;
                        }
                        if (sachkonto.KONTO == "0") continue;
                    }
                    else
                        continue;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out index))
                    {
                        sachkonto.KURZBEZ = arrLine[index].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = arrLine[index].Replace("\"", "");
                    }
                    // A converted number may carry a sub-account after a dot. Example: 1200.01
                    // keeps 1200 as KONTO and registers sub-account 01 with the account's name,
                    // the client number and the fiscal-year start. The main account then loses its
                    // name. Mandant_Nummer_Neu must be numeric here, or the row goes to
                    // ErrorResult.
                    string[] UKontoPart = sachkonto.KONTO.Split('.');
                    if (UKontoPart.Length > 1)
                    {
                        sachkonto.KONTO = UKontoPart[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, UKontoPart[1], sachkonto.BEZEICHNUNG, UKontoPart[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }
                    // Only a numeric main number is extended by Sachkonto_Nummern_Erweitern and
                    // added. Any other value falls under the same rejection rule as above.
                    if (double.TryParse(sachkonto.KONTO, out double kto))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                        }
                        continue;
                    }

                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                }
                catch (Exception exception)
                {
                    if (sachkonto.ErrorResult(exception, zal).ToString() != DialogResult.OK.ToString())
                        return;
                }
            }
            lines.Clear();
            try
            {
                // Sorted by numeric KONTO. A parse failure is swallowed and leaves insertion
                // order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Converts the posting file into a local list and hands it to Buchungen_Einzeln_BSL4 only
        /// after the last row. A row is dropped when its account is a skip account, when the
        /// account or counter-account conversion rejects it, when its amount is zero, or when it
        /// touches an opening-balance account or 9000.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> buchungen = new List<Buchung>();

            List<string[]> lines = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            //beginne bei 1 um die Titelzeile zu ignorieren
            int zal = 0;
            foreach (string[] arrLine in lines.Skip(1))
            {
                Buchung buchung = new Buchung();
                // A fresh unterkonto per row is shared by the account and the counter-account
                // conversion.
                Unterkonto unterkonto = new Unterkonto();

                zal++;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out int index))
                    {
                        buchung.AltKonto = arrLine[index].Replace("\"", "");
                        if (double.TryParse(buchung.AltKonto, out double DKtoNr))
                            buchung.AltKonto = DKtoNr.ToString();
                        // The skip test uses the Int64 form of a numeric AltKonto and the raw text
                        // otherwise. A skipped account ends the row before any conversion.
                        bool skipKonto = false;
                        if (double.TryParse(buchung.AltKonto, out double test))
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        else
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                        if (skipKonto)
                            continue;

                        // Ermitteln_Konto sets Abgelehnt on failure. A rejected row is listed as a
                        // hint and not processed further.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else continue;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out index))
                    {
                        buchung.AltGegenkonto = arrLine[index].Replace("\"", "");
                        // An empty counter account is replaced by the clearing account
                        // Neu_Skr_VerrechnungsKonto before conversion.
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                        if (double.TryParse(buchung.AltGegenkonto, out double DKtoNr))
                            buchung.AltGegenkonto = DKtoNr.ToString();
                        buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        // When the counter account is rejected, AltKonto and KONTO are overwritten
                        // with the counter-account values, so the listed hint shows the account
                        // that failed.
                        if (buchung.Abgelehnt)
                        {
                            buchung.AltKonto = buchung.AltGegenkonto;
                            buchung.KONTO = buchung.GEGENKONTO;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungszaehler", out index))
                        buchung.Buchungssatznummer = arrLine[index].Replace("\"", "");

                    // The document date is checked against the fiscal year first and then also
                    // serves as the posting date. Example: Belegdatum 15.05.2023 gives
                    // KaldenderJahrMonat 5 and KaldenderJahrJahr 2023, while WjMonat is worked out
                    // from Wj_Beginn. A date that cannot be parsed throws and goes to ErrorResult.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out index))
                    {
                        buchung.BELEGDATUM = arrLine[index].Replace("\"", "");
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out index))
                        buchung.BELEGNR = arrLine[index].Replace("\"", "");
                    // Seite is read before Betrag because the sign depends on it. Example: 100
                    // with Seite Haben becomes -100 and lands in BetragHaben, while 100 with any
                    // other side stays positive in BetragSoll. A non-numeric amount throws and
                    // goes to ErrorResult.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Seite", out index))
                        buchung.BetragVorzeichen = arrLine[index].Replace("\"", "");
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out index))
                    {
                        buchung.BETRAG = Convert.ToDouble(arrLine[index].Replace("\"", ""));
                        if (buchung.BetragVorzeichen == "Haben")
                            buchung.BETRAG = buchung.BETRAG * (-1);
                        if (buchung.BETRAG < 0)
                            buchung.BetragHaben = buchung.BETRAG;
                        else
                            buchung.BetragSoll = buchung.BETRAG;
                    }
                    if (buchung.BETRAG == 0)
                        continue;
                    // Semicolons in both text columns become hyphens. The second text is appended
                    // after a space only when it is not empty.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out index))
                        buchung.BUCHUNGSTEXT = arrLine[index].Replace("\"", "").Replace(";", "-");


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext2", out index))
                    {
                        if (!string.IsNullOrEmpty(arrLine[index].Replace("\"", "")))
                            buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT + " " + arrLine[index].Replace("\"", "").Replace(";", "-");
                    }

                    // SortNumber falls back to an empty string when no Buchungszaehler value was
                    // set.
                    buchung.SortNumber = buchung.Buchungssatznummer ?? string.Empty;

                    // Postings on any opening-balance counter account, or on 9000, are left out.
                    // Saldenliste instead creates opening postings against those same accounts
                    // from EbSaldo. A non-numeric KONTO or GEGENKONTO throws here and goes to
                    // ErrorResult.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                        Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        continue;
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                        Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        continue;
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                        Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        continue;
                    if (Convert.ToInt64(buchung.KONTO) == 9000 ||
                        Convert.ToInt64(buchung.GEGENKONTO) == 9000)
                        continue;

                    // Every kept posting gets BUCHUNGSSL 4, while the opening postings built from
                    // the balance list get 7.
                    buchung.BUCHUNGSSL = ("4");
                    buchungen.Add(buchung);
                }
                catch (Exception exception)
                {
                    // Any answer but OK stops the read before Buchungen_Einzeln_BSL4, so none of
                    // the collected postings is handed on.
                    if (buchung.ErrorResult(exception, zal).ToString() != DialogResult.OK.ToString())
                        return;
                }
            }
            lines.Clear();

            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungen, faktoren);
        }

        /// <summary>
        /// Converts the balance list into separate lists for general-ledger, customer and supplier
        /// balances. Each balance is dated at the fiscal-year end, with the clearing account as
        /// counter account. Every nonzero opening balance additionally becomes an opening posting
        /// that is added straight to ListeBuchung.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            //beginne bei 1 um die Titelzeile zu ignorieren
            int zaehler = 0;
            foreach (string[] arrLine in lines.Skip(1))
            {
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();
                zaehler++;
                try
                {
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out int index))
                    {
                        saldo.AltKonto = arrLine[index].Replace("\"", "");
                        // Kontonummer must be numeric, because it is normalized through Int64
                        // before Konverter_Konto_Kontenplan; a non-numeric value throws to
                        // ErrorResult. Example: 0001200 is converted as 1200. A converted result
                        // such as 1200.01 keeps only 1200.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

                        var zaehlerParts = saldo.KONTO.Split('.');
                        if (zaehlerParts.Length > 1)
                            saldo.KONTO = zaehlerParts[0];

                        // NEU_KontoNummernErweiternKonto receives both the main number and the
                        // original number.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else
                        continue;

                    // The skip test comes after the conversion here. A number that fails to
                    // convert therefore reaches ErrorResult even when it would have been skipped.
                    bool skipKonto = false;
                    if (double.TryParse(saldo.AltKonto, out double test))
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                    else
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                    if (skipKonto)
                        continue;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontoname", out index))
                        saldo.BEZEICHNUNG = arrLine[index].Replace("\"", "");

                    // Kennung names the account type: Debitor, Kreditor and Sachkonto become D, K
                    // and S, and any other text is kept as it stands.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kennung", out index))
                    {
                        saldo.TypKonto = arrLine[index].Replace("\"", "");
                        switch (saldo.TypKonto)
                        {
                            case "Debitor":
                                saldo.TypKonto = "D";
                                break;

                            case "Kreditor":
                                saldo.TypKonto = "K";
                                break;

                            case "Sachkonto":
                                saldo.TypKonto = "S";
                                break;

                            default:
                                break;
                        }
                    }

                    // Example: EBSoll 1500 and EBHaben 200.50 give EbSaldo 1299.50. SummeSoll 300
                    // and SummeHaben 1000 give JahrBewegung -700. EndSaldo is then 599.50. Each
                    // result is rounded to two decimals.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EBSoll", out index))
                        saldo.EbSoll = Convert.ToDouble(arrLine[index].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EBHaben", out index))
                        saldo.EbHaben = Convert.ToDouble(arrLine[index].Replace("\"", ""));
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("SummeSoll", out index))
                        saldo.JvkzSoll = Convert.ToDouble(arrLine[index].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("SummeHaben", out index))
                        saldo.JvkZHaben = Convert.ToDouble(arrLine[index].Replace("\"", ""));
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    // SaldoLetzterMonat gets the yearly debit and credit totals before EndSaldo is
                    // formed.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);

                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    // An account whose opening balance, movement and end balance are all zero is
                    // dropped entirely, with no list entry and no opening posting.
                    if (saldo.EbSaldo == 0 && saldo.JahrBewegung == 0 && saldo.EndSaldo == 0)
                    {
                        continue;
                    }

                    // A type other than S, D or K is only reported in a message box and its
                    // balance is not stored. The opening posting below is still built for it.
                    if (saldo.TypKonto == "S")
                    {
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (saldo.TypKonto == "D")
                    {
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else if (saldo.TypKonto == "K")
                    {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                    else
                    {
                        MessageBox.Show("Konto der Saldenliste ist keinem Bereich zugeordnet");
                    }

                    // A nonzero opening balance becomes a posting dated Wj_Beginn in fiscal month
                    // 1, with document number SV and the signed EbSaldo as amount, so a debit
                    // balance stays positive. Its counter account depends on the type:
                    // Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred.
                    if (saldo.EbSaldo != 0)
                    {
                        Buchung buchungSaldoVortrag = new Buchung();

                        buchungSaldoVortrag.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchungSaldoVortrag.WjMonat = 1;
                        buchungSaldoVortrag.KaldenderJahrMonat = DateTime.Parse(buchungSaldoVortrag.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungSaldoVortrag.KaldenderJahrJahr = DateTime.Parse(buchungSaldoVortrag.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungSaldoVortrag.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungSaldoVortrag.AltKonto = saldo.AltKonto;
                        buchungSaldoVortrag.KONTO = saldo.KONTO;
                        bool skipKonto2 = false;
                        // An account reported by SkipKonto_Check gets no opening posting.
                        if (double.TryParse(buchungSaldoVortrag.AltKonto, out double DKtoNr))
                            skipKonto2 = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungSaldoVortrag.AltKonto).ToString());
                        else
                            skipKonto2 = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);

                        if (skipKonto2)
                            continue;
                        buchungSaldoVortrag.BELEGNR = "SV";
                        if (saldo.TypKonto == "S")
                        {
                            buchungSaldoVortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (saldo.TypKonto == "D")
                        {
                            buchungSaldoVortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (saldo.TypKonto == "K")
                        {
                            buchungSaldoVortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        buchungSaldoVortrag.BUCHUNGSSL = ("7");
                        buchungSaldoVortrag.BELEGDATUM = buchungSaldoVortrag.BUCHUNGSDATUMTAG;
                        buchungSaldoVortrag.BETRAG = saldo.EbSaldo;
                        buchungSaldoVortrag.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        // These postings go straight into ListeBuchung and do not pass through
                        // Buchungen_Einzeln_BSL4.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchungSaldoVortrag);
                    }

                }
                catch (Exception exception)
                {
                    if (saldo.ErrorResult(exception, zaehler).ToString() != DialogResult.OK.ToString())
                        return;
                }
            }
            lines.Clear();
            // All three lists are sorted by numeric KONTO without a handler, so a non-numeric
            // KONTO throws out of the method. A read aborted through ErrorResult returns before
            // this point and stays unsorted.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion Interface-Implementierung Erkennung vom Provider



    }
}
