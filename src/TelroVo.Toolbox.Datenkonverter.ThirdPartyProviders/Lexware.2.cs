/*
 * Reads one fiscal year from a tab-separated accounting export and turns it into the converter's
 * client, account, balance, booking and asset records. CanConvert and SetControls decide whether
 * this provider applies. MandantenstammAusWirtschaftsjahr builds the client record from the
 * company and chart files, and it can split a folder that holds several years. DatenEinlesen then
 * finds the year's files and calls the importers in a fixed order. Two instance dictionaries carry
 * state between importers: EinzelneKonten fills the account filter that Konten applies, and Konten
 * fills the names that Saldenliste attaches, so these calls must stay in that order on one
 * instance.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using SearchOption = System.IO.SearchOption;
using FileSystem = Microsoft.VisualBasic.FileIO.FileSystem;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for one export format. Apart from the two dictionaries, the
    /// only mutable state is the encoding and three settable flags. An instance can therefore be
    /// reused, but the dictionaries then carry values from one run into the next, as their own
    /// comments describe.
    /// </summary>
    class Lexware : IThirdPartyProvider
    {
        /// <summary>
        /// This maps a converted G/L account number to its short name. It is filled by Konten and
        /// read by Saldenliste for the balance names. It is never cleared, so names from an earlier
        /// import stay in it.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// This maps each old account found in the balance list to its converted number. Konten
        /// imports only these accounts while the dictionary holds any entry.
        /// </summary>
        private Dictionary<string, string> Dict_Konten_Einzeln = new Dictionary<string, string>();
        /// <summary>
        /// A fixed label that is the same for every instance and every input. Nothing in the import
        /// methods below changes it.
        /// </summary>
        public string Aufbereitungsart { get => "BSL 4"; }

        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// From here through the two prefix values, every getter returns a literal. These
        /// capability flags cannot change at run time through this class. Changing what this
        /// provider reports means editing these return values.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get
            {
                return true;
            }
        }
        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return true;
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
        /// The client master is the only selection reported as checked but not enabled. It is
        /// always part of the selection this provider reports, and these flags offer no way to turn
        /// it off.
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
        /// Open-item lists are reported both disabled and unselected. DatenEinlesen has no branch
        /// that reads such lists from this export.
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
        /// Reports that documents are prepared. DatenEinlesen and Buchungen still decide document
        /// work from faktoren.Dokumente_Aufbereiten, not from this property.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get
            {
                return true;
            }
        }
        public bool FreieFelder
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// Returns true for this export. The skip checks in Buchungen and Buchungen_Saldenliste go
        /// through kontenrahmen_Alt.SkipKonto_Check and do not read this property.
        /// </summary>
        public bool skipKonten_Standard
        {
            get
            {
                return true;
            }
        }
        /// <summary>
        /// Apart from Automatically and Buchungskreisverwaltung, this is the only flag with a
        /// setter. It starts as true, and the caller may change it.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Every prefix option is reported off and not enabled, and both prefix values below are 0.
        /// This provider therefore asks for no debtor or creditor number prefixes.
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
        /// <summary>
        /// The debtor and creditor prefix values are fixed at 0, which matches the prefix options
        /// above being switched off.
        /// </summary>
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
        /// The class is not partial and does not override ToString, so this gives the
        /// namespace-qualified type name. MandantenstammAusWirtschaftsjahr keeps only the part
        /// after the last dot as the provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }

        /// <summary>
        /// Exports are read as Windows-1252.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        /// <summary>
        /// A folder counts as this export when it holds a company file, a journal file and a chart
        /// file. Names are compared in lowercase as substrings, so year-suffixed names like
        /// "jour_bp2021.txt" match too.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // One flag per expected file kind. A flag only ever changes from false to true, so the
            // order of the paths does not matter. An empty sequence returns false.
            var datGevunden = false;
            var journalGevunden = false;
            var kontoGevunden = false;
            var saldenGevunden = false;

            // The markers are lowercase because each file name is lowered before the comparison.
            // Contains matches anywhere in the name, so a name like "alt_firma_x.txt" also counts
            // as a company file.
            const string strFirmDat = "firma_";
            const string strJournalDat = "jour_bp";
            const string strKontoDat = "ktpl_bp";
            const string strSaldenDat = "sald_bp";
            foreach (var item in FremdanbieterInfos)
            {
                // FileInfo here only parses the path, and Name is taken from the string. The files
                // do not need to exist for this check.
                var info = new FileInfo(item);
                // The four tests are independent ifs, not an else chain. One name can set more
                // than one flag, for example a name that contains both "firma_" and "ktpl_bp".
                if (info.Name.ToLower().Contains(strFirmDat))
                {
                    datGevunden = true;
                }
                if (info.Name.ToLower().Contains(strJournalDat))
                {
                    journalGevunden = true;
                }
                if (info.Name.ToLower().Contains(strKontoDat))
                {
                    kontoGevunden = true;
                }
                if (info.Name.ToLower().Contains(strSaldenDat))
                {
                    saldenGevunden = true;
                }
            }
            // Only the company, journal and chart flags decide the result. A folder without a
            // balance list still counts as convertible, and DatenEinlesen later shows a message
            // when the year's balance list is missing.
            return datGevunden && journalGevunden && kontoGevunden;
        }
        /// <summary>
        /// Builds a new list on every call. It holds five fixed provider display names, which
        /// SetControls compares against.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Lexware Buchhalter", "Lexware Financial Office", "Lexware Premium", "Lexware Professional", "Lexware neue Steuerkanzlei" };
        }
        /// <summary>
        /// The check is exact and case-sensitive against the embedded provider names.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // Stays false unless an entry equals ProviderName exactly. A null ProviderName never
            // equals an entry, so it also gives false.
            var CanConvert = false;
            EmbeddedProvider();

            // The loop stops at the first match. The five names are all different, so the order of
            // the entries does not change the result.
            foreach (var Provider in EmbeddedProvider())
            {
                if (Provider == ProviderName)
                {
                    CanConvert = true; break;
                }
            }

            return CanConvert;
        }

        /// <summary>
        /// This builds the client master record for one period folder. In manual mode the check is
        /// done by Analyse. Otherwise the folder is first tested for several fiscal years, and a
        /// split there ends the method with Result false.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // One Analyse instance per call. It serves both the manual check and the error dialog
            // for this client record.
            var analyse = new Analyse();
            var liMandantenstamm = new List<Mandantenstamm>();
            FileInfo info;
            // A single record is built and returned on every path, always as the only element of
            // liMandantenstamm. A failed company-file read replaces it with a fresh, empty record.
            var Mandantenstamm = new Mandantenstamm();

            // Exact, case-sensitive match on "manuell". Any other value, including null, takes the
            // automatic path, which checks the folder for several fiscal years.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
            }
            else
            {
                // Result is set to true before the split check runs. On the automatic path, only
                // AufteilungWirtschaftsJahre can then clear it.
                Mandantenstamm.Result = true;
                AufteilungWirtschaftsJahre(PathZeitraum, Mandantenstamm);
            }

            // In manual mode FremdanbieterCheckManuell decides Result. In automatic mode only a
            // multi-year folder makes it false.
            if (!Mandantenstamm.Result)
            {
                // A failed check only returns early when the error dialog answers "OK". Any other
                // answer falls through to the saved-settings merge and returns the record.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // This return comes before the saved settings are merged, so a confirmed
                    // failure never picks up values from dtb_mandant2.csv.
                    liMandantenstamm.Add(Mandantenstamm);
                    return liMandantenstamm;
                }
            }
            else
            {
                // MehrereJahreGefunden and ListNeuesVerzeichnis come from a new Analyse object
                // that is not filled in this method. Only Analyse's own behaviour can set them.
                if (analyse.MehrereJahreGefunden)
                {
                    string NeuOrdner = string.Empty;

                    // Each new folder is followed by a CRLF. Two folders ending in "\2020" and
                    // "\2021" therefore appear on separate lines in the message.
                    foreach (var Ordner in analyse.ListNeuesVerzeichnis) { NeuOrdner += Ordner + Constants.vbCrLf; }

                    // The message only informs the user. It asks the user to pick one of the
                    // listed folders and start again, and its dialog result is not read.
                    MessageBox.Show("Die Jahre wurden im Ordner " + Constants.vbCrLf + Constants.vbCrLf + NeuOrdner + Constants.vbCrLf + "aufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    // The client number is cleared and Result is set to false, so the caller gets
                    // a record it cannot convert. On this path the saved settings are not merged
                    // either.
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Mandantenstamm.Result = false;
                    liMandantenstamm.Add(Mandantenstamm);

                    return liMandantenstamm;
                }
                else
                {
                    var a = new List<string>();

                    var li = new List<string>();
                    // The try spans every company file found. An error in any one of them ends the
                    // reading of all of them, not just that file, and the outer handler below
                    // takes over.
                    try
                    {

                        // Mandantenstamm einlesen
                        li = Directory.EnumerateFiles(PathZeitraum, "firma_bp*.txt".ToLower(), SearchOption.AllDirectories).ToList();
                        // Every company file below the folder is read in turn into the same
                        // record. When several files match, the values from the last one
                        // enumerated remain, except for fields that only an earlier file set.
                        for (int i = 0, loopTo = li.Count - 1; i <= loopTo; i++)
                        {
                            info = new FileInfo(li[i]);
                            // The whole file is read with the class encoding, but only its second
                            // line is used below.
                            a = File.ReadAllLines(info.FullName, encoding).ToList();
                            // The year part of the file name: "firma_bp2021.txt" gives "2021".
                            // Replace is case-sensitive, so the name must use the lowercase prefix
                            // and extension for str to hold only the year.
                            var str = info.Name.Replace("firma_bp", "").Replace(".txt", "");
                            for (int n = 0, loopTo1 = a.Count - 1; n <= loopTo1; n++)
                            {
                                if (n == 1)
                                {
                                    // Fields are split on tabs only, with no quote handling. The
                                    // surrounding quotes are removed field by field below.
                                    var Splitter = a[n].Split('\t');
                                    // A 12-column line is first read in a short layout with the
                                    // period at column 10 as "dd.mm - dd.mm". If that fails (for
                                    // example index or Substring errors), it is read again in the
                                    // long layout with email, URL and the period at column 11.
                                    if (Splitter.Length == 12)
                                    {
                                        // The short layout sets neither Email nor Url and takes no
                                        // chart number. Phone and fax come from columns 5 and 6,
                                        // and column 4 is not read.
                                        try
                                        {
                                            // In the short layout Jahr comes from the file name.
                                            // The long layout in the catch below replaces it with
                                            // the start year from the period text.
                                            Mandantenstamm.Jahr = str;
                                            Mandantenstamm.Kurzbezeichnung = Splitter[0].Replace("\"", "");
                                            Mandantenstamm.Name1 = Splitter[0].Replace("\"", "");
                                            Mandantenstamm.Strasse = Splitter[1].Replace("\"", "");
                                            Mandantenstamm.Plz = Splitter[2].Replace("\"", "");
                                            Mandantenstamm.Ort = Splitter[3].Replace("\"", "");
                                            Mandantenstamm.Telefon1 = Splitter[5].Replace("\"", "");
                                            Mandantenstamm.Fax = Splitter[6].Replace("\"", "");
                                            // A "€" currency symbol is stored as "EUR".
                                            Mandantenstamm.Hauswaehrung = Splitter[7].Replace("\"", "").Replace("€", "EUR");
                                            Mandantenstamm.VersteuerungsArt = Splitter[8].Replace("\"", "");
                                            // The accounting method text is mapped to cash basis
                                            // "ist" or accrual "soll". Any other text becomes
                                            // "unbekannt".
                                            if (Mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung") { Mandantenstamm.VersteuerungsArt = "ist"; } else if (Mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich") { Mandantenstamm.VersteuerungsArt = "soll"; } else { Mandantenstamm.VersteuerungsArt = "unbekannt"; }


                                            // The period column is split at its dash: "01.07 -
                                            // 30.06" gives "01.07 " and " 30.06". A value without
                                            // a dash makes datum[1] throw, which switches to the
                                            // long layout.
                                            var datum = Splitter[10].Replace("\"", "").Split('-');
                                            // In the short layout the start is "dd.mm" after
                                            // spaces are removed. Example: "01.07" gives day "01"
                                            // and month "07". The year comes from the file name
                                            // for both start and end.
                                            Mandantenstamm.WjBeginnTag = datum[0].Replace(" ", "").Substring(0, 2);
                                            // Substring(3, 2) skips the dot: in "01.07", index 3
                                            // starts "07". A start part shorter than five
                                            // characters throws, and the long layout takes over.
                                            Mandantenstamm.WjBeginnMonat = datum[0].Replace(" ", "").Substring(3, 2);
                                            Mandantenstamm.WjBeginnJahr = str;
                                            // WjBeginn is put together as "dd.mm.yyyy". For file
                                            // year 2021, a start of "01.07" gives "01.07.2021".
                                            Mandantenstamm.WjBeginn = Mandantenstamm.WjBeginnTag + "." + Mandantenstamm.WjBeginnMonat + "." + Mandantenstamm.WjBeginnJahr;

                                            // The end follows the same rule: " 30.06" loses its
                                            // space and gives day "30" and month "06".
                                            Mandantenstamm.WjEndeTag = datum[1].Replace(" ", "").Substring(0, 2);
                                            Mandantenstamm.WjEndeMonat = datum[1].Replace(" ", "").Substring(3, 2);
                                            Mandantenstamm.WjEndeJahr = str;
                                            Mandantenstamm.WjEnde = Mandantenstamm.WjEndeTag + "." + Mandantenstamm.WjEndeMonat + "." + Mandantenstamm.WjEndeJahr;
                                        }
                                        catch
                                        {
                                            // The long layout is read from scratch and overwrites
                                            // every field the short attempt may have set before it
                                            // failed. An error here is not caught locally and goes
                                            // to the outer handler, which discards the record.
                                            Mandantenstamm.Jahr = str;
                                            Mandantenstamm.Kurzbezeichnung = Splitter[0].Replace("\"", "");
                                            Mandantenstamm.Name1 = Splitter[0].Replace("\"", "");
                                            Mandantenstamm.Strasse = Splitter[1].Replace("\"", "");
                                            Mandantenstamm.Plz = Splitter[2].Replace("\"", "");
                                            Mandantenstamm.Ort = Splitter[3].Replace("\"", "");
                                            Mandantenstamm.Telefon1 = Splitter[4].Replace("\"", "");
                                            Mandantenstamm.Fax = Splitter[5].Replace("\"", "");
                                            Mandantenstamm.Email = Splitter[6].Replace("\"", "");
                                            Mandantenstamm.Url = Splitter[7].Replace("\"", "");
                                            Mandantenstamm.Hauswaehrung = Splitter[8].Replace("\"", "").Replace("€", "EUR");
                                            Mandantenstamm.VersteuerungsArt = Splitter[9].Replace("\"", "");
                                            if (Mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung") { Mandantenstamm.VersteuerungsArt = "ist"; } else if (Mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich") { Mandantenstamm.VersteuerungsArt = "soll"; } else { Mandantenstamm.VersteuerungsArt = "unbekannt"; }


                                            // Example: "01.01.21 - 31.12.21" splits into "01.01.21
                                            // " and " 31.12.21". Each part is then split at its
                                            // dots into day, month and two-digit year.
                                            var datum = Splitter[11].Replace("\"", "").Split('-');
                                            var start = datum[0].Split('.');
                                            // In the long layout each date is "dd.mm.yy", and "20"
                                            // is put in front of the year. Jahr is then taken from
                                            // the start year rather than the file name.
                                            Mandantenstamm.WjBeginnTag = start[0].Replace(" ", "").TrimStart();  // .tt.mm.jj - Format
                                            Mandantenstamm.WjBeginnMonat = start[1].Replace(" ", "").TrimStart();
                                            // The trailing space of the start year is removed
                                            // here, so "21 " becomes "21" before "20" is put in
                                            // front, giving "2021".
                                            Mandantenstamm.WjBeginnJahr = start[2].Replace(" ", "").TrimStart();
                                            Mandantenstamm.WjBeginnJahr = "20" + Mandantenstamm.WjBeginnJahr;
                                            // With the example above, WjBeginn becomes
                                            // "01.01.2021".
                                            Mandantenstamm.WjBeginn = Mandantenstamm.WjBeginnTag + "." + Mandantenstamm.WjBeginnMonat + "." + Mandantenstamm.WjBeginnJahr;

                                            var ende = datum[1].Split('.');
                                            // The leading space of the end part is removed, so "
                                            // 31" becomes "31". WjEnde then becomes "31.12.2021".
                                            Mandantenstamm.WjEndeTag = ende[0].Replace(" ", "").TrimStart();
                                            Mandantenstamm.WjEndeMonat = ende[1].Replace(" ", "").TrimStart();
                                            Mandantenstamm.WjEndeJahr = ende[2].Replace(" ", "").TrimStart();
                                            Mandantenstamm.WjEndeJahr = "20" + Mandantenstamm.WjEndeJahr;
                                            Mandantenstamm.Jahr = Mandantenstamm.WjBeginnJahr;
                                            Mandantenstamm.WjEnde = Mandantenstamm.WjEndeTag + "." + Mandantenstamm.WjEndeMonat + "." + Mandantenstamm.WjEndeJahr;
                                        }
                                    }
                                    else
                                    {
                                        // A line without exactly 12 columns is read only in the
                                        // long layout. With fewer than 12 columns, Splitter[11]
                                        // throws into the outer handler, and the record is
                                        // discarded.
                                        Mandantenstamm.Jahr = str;
                                        Mandantenstamm.Kurzbezeichnung = Splitter[0].Replace("\"", "");
                                        Mandantenstamm.Name1 = Splitter[0].Replace("\"", "");
                                        Mandantenstamm.Strasse = Splitter[1].Replace("\"", "");
                                        Mandantenstamm.Plz = Splitter[2].Replace("\"", "");
                                        Mandantenstamm.Ort = Splitter[3].Replace("\"", "");
                                        Mandantenstamm.Telefon1 = Splitter[4].Replace("\"", "");
                                        Mandantenstamm.Fax = Splitter[5].Replace("\"", "");
                                        Mandantenstamm.Email = Splitter[6].Replace("\"", "");
                                        Mandantenstamm.Url = Splitter[7].Replace("\"", "");
                                        Mandantenstamm.Hauswaehrung = Splitter[8].Replace("\"", "").Replace("€", "EUR");
                                        Mandantenstamm.VersteuerungsArt = Splitter[9].Replace("\"", "");
                                        if (Mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung") { Mandantenstamm.VersteuerungsArt = "ist"; } else if (Mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich") { Mandantenstamm.VersteuerungsArt = "soll"; } else { Mandantenstamm.VersteuerungsArt = "unbekannt"; }

                                        try
                                        {
                                            // Characters 4 and 5 of column 10 are read as the
                                            // chart number. Converting to int removes leading
                                            // zeros, so "03" becomes "3". A short or non-numeric
                                            // value leaves SKR empty and marks it unknown.
                                            Mandantenstamm.SKR = Convert.ToInt32(Splitter[10].Replace("\"", "").Substring(4, 2)).ToString();
                                            // Marks the chart number as taken from the company
                                            // file, not detected from the chart.
                                            Mandantenstamm.SkrArt = "angeliefert";
                                        }
                                        catch
                                        {
                                            Mandantenstamm.SKR = "";
                                            Mandantenstamm.SkrArt = "unbekannt";
                                        }

                                        // In this layout the period is at column 11, in the same
                                        // "dd.mm.yy - dd.mm.yy" form as in the catch above.
                                        var datum = Splitter[11].Replace("\"", "").Split('-');
                                        var start = datum[0].Split('.');
                                        Mandantenstamm.WjBeginnTag = start[0].Replace(" ", "").TrimStart();  // .tt.mm.jj - Format
                                        Mandantenstamm.WjBeginnMonat = start[1].Replace(" ", "").TrimStart();
                                        Mandantenstamm.WjBeginnJahr = start[2].Replace(" ", "").TrimStart();
                                        Mandantenstamm.WjBeginnJahr = "20" + Mandantenstamm.WjBeginnJahr;
                                        Mandantenstamm.WjBeginn = Mandantenstamm.WjBeginnTag + "." + Mandantenstamm.WjBeginnMonat + "." + Mandantenstamm.WjBeginnJahr;

                                        var ende = datum[1].Split('.');
                                        Mandantenstamm.WjEndeTag = ende[0].Replace(" ", "").TrimStart();
                                        Mandantenstamm.WjEndeMonat = ende[1].Replace(" ", "").TrimStart();
                                        Mandantenstamm.WjEndeJahr = ende[2].Replace(" ", "").TrimStart();
                                        Mandantenstamm.WjEndeJahr = "20" + Mandantenstamm.WjEndeJahr;
                                        Mandantenstamm.Jahr = Mandantenstamm.WjBeginnJahr;
                                        Mandantenstamm.WjEnde = Mandantenstamm.WjEndeTag + "." + Mandantenstamm.WjEndeMonat + "." + Mandantenstamm.WjEndeJahr;
                                    }

                                    // The folder of the company file is stored as the original
                                    // accounting path, not PathZeitraum. For a file in a
                                    // subfolder, these two differ.
                                    Mandantenstamm.PathOriginalFibu = info.DirectoryName;
                                    // The provider name is the class name without its namespace.
                                    Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                }
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        MessageBox.Show(exc.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        // If reading the company file fails, every value read so far is discarded.
                        // The chart-based detection below still runs on the empty record.
                        Mandantenstamm = new Mandantenstamm();
                    }

                    // Chart detection has its own try, so it still runs after a failed
                    // company-file read. Any error in it, from a missing column to a non-numeric
                    // number, is swallowed. The record keeps whatever this block set before the
                    // error.
                    try
                    {
                        var konverter1 = new List<string>();
                        var aktuellesVerzeichnis = new List<string>();

                        // Only the first chart file found is used to detect special accounts.
                        // Column 1 is the name and column 0 is the number. Each search takes the
                        // first name that starts with the given text, compared in lowercase.
                        konverter1 = Directory.EnumerateFiles(PathZeitraum, "ktpl_bp*.txt".ToLower(), SearchOption.AllDirectories).ToList();
                        // Without a chart file, SkrParameter is never called, and the account
                        // lengths and their labels are left untouched.
                        if (konverter1.Count > 0)
                        {
                            // For every account kind below, column 1 is searched and column 0 is
                            // returned.
                            var splitIndex = 1;
                            var valueIndex = 0;
                            var bank = string.Empty;
                            var forderungen = string.Empty;
                            var transit = string.Empty;
                            var kasse = string.Empty;
                            var edv = string.Empty;
                            var saldenvortragSachkonten = string.Empty;
                            var verbindlichkeiten = string.Empty;

                            aktuellesVerzeichnis = File.ReadAllLines(konverter1[0], encoding).ToList();
                            for (int i = 0, loopTo2 = aktuellesVerzeichnis.Count - 1; i <= loopTo2; i++)
                            {
                                // ElementAt(1) needs a tab in the line. A line without one, such
                                // as an empty line, throws before the first match and ends all
                                // detection through the empty catch.
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    bank = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    // Numbers are normalized through Int64, so "01200" becomes
                                    // "1200". A non-numeric number throws, and the empty catch
                                    // below skips all remaining detection.
                                    bank = Convert.ToString(Convert.ToInt64(bank));
                                    // break keeps the first matching chart line. Later accounts
                                    // whose names also start with "bank" are ignored.
                                    break;
                                }
                            }

                            // Each search scans the whole chart again from its first line. A throw
                            // in an earlier search ends all detection, so SkrParameter is then
                            // never called.
                            for (int i = 0, loopTo3 = aktuellesVerzeichnis.Count - 1; i <= loopTo3; i++)
                            {
                                // The texts are compared as prefixes of the lowered name.
                                // "Forderungen aus Lieferungen" matches, while "Sonstige
                                // Forderungen" does not.
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                                {
                                    forderungen = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    forderungen = Convert.ToString(Convert.ToInt64(forderungen));
                                    break;
                                }
                            }

                            for (int i = 0, loopTo4 = aktuellesVerzeichnis.Count - 1; i <= loopTo4; i++)
                            {
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("transit"))
                                {
                                    transit = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    transit = Convert.ToString(Convert.ToInt64(transit));
                                    break;
                                }
                            }

                            for (int i = 0, loopTo5 = aktuellesVerzeichnis.Count - 1; i <= loopTo5; i++)
                            {
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    kasse = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    kasse = Convert.ToString(Convert.ToInt64(kasse));
                                    break;
                                }
                            }

                            for (int i = 0, loopTo6 = aktuellesVerzeichnis.Count - 1; i <= loopTo6; i++)
                            {
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                {
                                    edv = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    edv = Convert.ToString(Convert.ToInt64(edv));
                                    break;
                                }
                            }

                            for (int i = 0, loopTo7 = aktuellesVerzeichnis.Count - 1; i <= loopTo7; i++)
                            {
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                                {
                                    saldenvortragSachkonten = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    saldenvortragSachkonten = Convert.ToString(Convert.ToInt64(saldenvortragSachkonten));
                                    break;
                                }
                            }

                            for (int i = 0, loopTo8 = aktuellesVerzeichnis.Count - 1; i <= loopTo8; i++)
                            {
                                if (aktuellesVerzeichnis[i].Split('\t').ElementAt(splitIndex).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                                {
                                    verbindlichkeiten = aktuellesVerzeichnis[i].Split('\t').ElementAt(valueIndex).Replace("\"", string.Empty);
                                    verbindlichkeiten = Convert.ToString(Convert.ToInt64(verbindlichkeiten));
                                    break;
                                }
                            }

                            // All seven values are passed on. Any account kind not found in the
                            // chart is passed as an empty string.
                            Mandantenstamm.SkrParameter(Mandantenstamm, bank, forderungen, transit, kasse, edv, saldenvortragSachkonten, verbindlichkeiten);

                            // Person accounts are always taken as one digit longer than G/L
                            // accounts. For example, a length of 4 gives 5.
                            Mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(Mandantenstamm.LaengeSachkonten) + 1);
                            // Both length labels are set only after the person-account length has
                            // been computed. If LaengeSachkonten is not a whole number, the
                            // conversion above throws, and both labels stay unset.
                            Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            Mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                        }

                        konverter1.Clear();
                        aktuellesVerzeichnis.Clear();
                    }
                    catch
                    {
                    }
                }
            }

            // Settings saved earlier for this client in dtb_mandant2.csv are merged last, so they
            // apply on top of everything read above.
            var li1 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            // All matching files below the folder are passed as one list. This step runs on the
            // success path and on a failed check that was not answered with OK.
            if (li1.Count > 0) { Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, li1); }

            liMandantenstamm.Add(Mandantenstamm);

            return liMandantenstamm;
        }

        /// <summary>
        /// This counts the journal files below the folder that are not already converted. With more
        /// than one, the user may copy each year into a sibling folder named after the year. In
        /// every multi-year case Result is set to false, so conversion does not continue on the
        /// mixed folder.
        /// </summary>
        private void AufteilungWirtschaftsJahre(string PathZeitraum, Mandantenstamm mandantenstamm)
        {
            // Every file below the folder is listed once. Only the exclusion test below reads this
            // list.
            var li1 = Directory.EnumerateFiles(PathZeitraum, "*.*", SearchOption.AllDirectories).ToList();

            var oldJahr = new Dictionary<string, string>();

            var a = new List<string>();
            var folderList = new List<FileInfo>();

            var info2 = default(FileInfo);
            var infoJahr = new List<FileInfo>();

            oldJahr.Clear();
            infoJahr.Clear();
            foreach (var afile in li1)
            {
                info2 = new FileInfo(afile);
                // These exclusions only fill folderList, which is cleared before each copy. They
                // do not affect what gets copied.
                if (!info2.FullName.Contains("DLS") && !info2.FullName.Contains("AFA") & !info2.FullName.Contains("Anla"))
                {
                    folderList.Add(info2);
                }
            }

            // Journals are counted per file, so "jour_bp2020.txt" and "jour_bp2021.txt" count as
            // two years. Subfolders are searched too.
            foreach (var jahr in Directory.GetFiles(PathZeitraum, "jour_bp*.txt".ToLower(), SearchOption.AllDirectories))
            {
                info2 = new FileInfo(jahr);
                // Contains is case-sensitive here, so only the lowercase marker "-konvertiert"
                // keeps a converted journal out of the count.
                if (!info2.Name.Contains("-konvertiert"))
                {
                    infoJahr.Add(info2);
                }
            }

            // With zero or one journal, nothing is asked, and Result keeps the value the caller
            // set.
            if (infoJahr.Count > 1)
            {
                // The message states the number of journals found, for example 3 when there are
                // three year journals. It offers Yes to split and No to cancel.
                switch (MessageBox.Show("Es wurden " + infoJahr.Count + " Jahre gefunden. Sollen die Jahre in neue Ordner aufgeteilt werden?" + Constants.vbCrLf + Constants.vbCrLf + "Ja = Jahre werden aufgeteilt" + Constants.vbCrLf + Constants.vbCrLf + "Nein = Abbruch der Konvertierung", "Lexware", MessageBoxButtons.YesNo, MessageBoxIcon.Information))
                {
                    case DialogResult.Yes:
                        {
                            try
                            {
                                a.Clear();
                                string str, str2;
                                string str3, JahrName;
                                var loopTo2 = infoJahr.Count - 1;
                                for (var i = 0; i <= loopTo2; i++)
                                {
                                    // FileInfo.ToString returns the path it was created with, so
                                    // this rebuilds the same journal file.
                                    info2 = new FileInfo(infoJahr[i].ToString());
                                    // str is the journal's own folder. It is also the root of the
                                    // files copied for this year.
                                    str = info2.DirectoryName;
                                    // The parent of the journal folder. A journal in a drive root
                                    // has no parent, and the resulting exception is shown by the
                                    // outer catch, which stops the whole split.
                                    str2 = info2.Directory.Parent.FullName.ToString();
                                    var li2 = new List<string>();
                                    li2 = str.Split('\\').ToList();
                                    // The year comes from the journal file name: "jour_bp2021.txt"
                                    // gives "2021". The target folder is created beside the
                                    // journal's folder, under its parent.
                                    JahrName = info2.Name.Split('_')[1].Replace("bp", "").Replace(".txt", "");
                                    // Example: a journal at "...\Daten\Export\jour_bp2021.txt"
                                    // gives the target "...\Daten\2021".
                                    str3 = Path.Combine(str2, JahrName);
                                    a.Add(str3);

                                    // An existing year folder is reused, and copied files
                                    // overwrite files of the same name in it.
                                    if (!Directory.Exists(str3))
                                    {
                                        Directory.CreateDirectory(str3);
                                    }
                                    // The wait cursor is set for each year and is reset once that
                                    // year's copies have finished.
                                    Cursor.Current = Cursors.WaitCursor;
                                    // Cleared for each year, so only that year's files are copied
                                    // into its folder.
                                    folderList.Clear();

                                    // Every file below the journal folder, in all its subfolders,
                                    // is a candidate for this year.
                                    foreach (var folder in FileSystem.GetFiles(str, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.*"))
                                    {
                                        info2 = new FileInfo(folder);
                                        // All files in the journal's folder tree whose name
                                        // contains the year are copied, together with every
                                        // index.xml and every PDF. Existing files are overwritten.
                                        // A copy error shows a message and the next file is tried.
                                        if (info2.Name.ToString().Contains(JahrName) || info2.FullName.ToLower().Contains("index.xml") | info2.Name.EndsWith(".pdf"))
                                        {
                                            folderList.Add(info2);
                                        }
                                    }
                                    var loopTo3 = folderList.Count - 1;
                                    // Each candidate is copied straight into the year folder under
                                    // its bare file name. Files from different subfolders with the
                                    // same name overwrite each other, and the last one copied
                                    // remains.
                                    for (var j = 0; j <= loopTo3; j++)
                                    {
                                        info2 = new FileInfo(folderList[j].ToString());
                                        var strFileName = info2.Name;
                                        try
                                        {
                                            FileSystem.CopyFile(folderList[j].ToString(), Path.Combine(str3, strFileName), true);

                                        }
                                        catch (Exception exz)
                                        {
                                            // A failed copy is reported, and the loop goes on with
                                            // the next file.
                                            MessageBox.Show(exz.Message, "Aufteilung Wirtschaftsjahre Lexware", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        }
                                    }
                                    Cursor.Current = Cursors.Default;
                                }

                                a.Reverse();
                            }
                            catch (Exception ex)
                            {
                                // An error outside the per-file copy, such as creating the year
                                // folder, ends all remaining years. Files already copied stay
                                // where they are.
                                MessageBox.Show(ex.Message, "Aufteilung Wirtschaftsjahre Lexware", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }

                            mandantenstamm.Result = false;
                            break;
                        }

                    case DialogResult.No:
                        {
                            mandantenstamm.Result = false;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// This reads all export files for the fiscal year starting at faktoren.Wj_Beginn and fills
        /// thirdPartyProvidersImport. Files are found by name prefix plus the start year.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo info;
            var StringTextFieldReader = new List<string>();
            var StringTextFieldReaderListeAnlagenbuchhaltung = new List<string>();
            var StringTextFieldReaderListeAnlagenabgang = new List<string>();

            var KontoPath = string.Empty;
            var JournalPath = string.Empty;
            var SaldenPath = string.Empty;
            var FilePathListeAnlagenbuchhaltung = string.Empty;
            var FilePathAnlagenspiegel = string.Empty;
            var FilePathListeAnlagenabgang = string.Empty;
            // Every .txt file below the import path is classified by its lowered name. When
            // several files match the same kind, the last one enumerated wins, because each match
            // simply overwrites the path.
            foreach (var Datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories))
            {
                info = new FileInfo(Datei);
                var Auswahl = info.Name.ToLower();
                if (!Auswahl.Contains("-konvertiert"))
                {
                    // The chart of accounts is matched either by year ("ktpl_bp<year>") or as the
                    // plain file "ktpl_bp.txt". The journal and the balance list must carry the
                    // year. Any file containing "-konvertiert" is ignored, so converted output is
                    // never read back in.
                    if (Auswahl.Contains(("ktpl_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()) | Auswahl.Contains("ktpl_bp.txt".ToLower()))
                    {
                        // The chart path is kept only when debtors, creditors or G/L accounts are
                        // selected. Otherwise Konten is not called, and it adds no names to
                        // Dict_Beschriftungen in this run.
                        if (faktoren.Chk_Debitoren == true | faktoren.Chk_Kreditoren == true | faktoren.Chk_Sachkonten == true)
                        {
                            KontoPath = info.FullName;
                        }
                    }
                    else if (Auswahl.Contains(("jour_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                    {
                        // Journal rows are only read when bookings are selected. Without that,
                        // JournalPath stays empty.
                        if (faktoren.Chk_Buchungen == true)
                        {
                            JournalPath = info.FullName;
                            // Document lookup runs once for each matching journal file found,
                            // before any booking is parsed.
                            if (faktoren.Dokumente_Aufbereiten == true) { thirdPartyProvidersImport.Belege_Ermitteln(faktoren); }
                        }
                    }
                    else if (Auswahl.Contains(("sald_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                    {
                        // Only the balance list for the fiscal-year start year is taken. If
                        // several files match, the last one enumerated wins.
                        if (faktoren.Chk_Saldenlisten == true) { SaldenPath = info.FullName; }
                    }
                }
            }

            // Journal für Anlagen einlesen              
            var JournalDateien = Directory.EnumerateFiles(faktoren.Path_Import, "jour_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year + ".txt".ToLower(), SearchOption.AllDirectories).ToList();
            // Asset files are searched from the parent of the first matching journal's folder, so
            // they must lie in that parent's tree. Without a year journal no asset file is found,
            // and the asset import is skipped.
            var AnlagenDateien = new List<string>();
            // This search uses the exact name "jour_bp<year>.txt", unlike the substring test
            // above.
            if (JournalDateien.Count > 0)
            {
                info = new FileInfo(JournalDateien[0]);
                var StepBackToRoot = info.Directory.Parent.FullName.ToString();
                AnlagenDateien = Directory.EnumerateFiles(StepBackToRoot, "*.txt".ToLower(), SearchOption.AllDirectories).ToList();
            }
            // Asset files are classified without the "-konvertiert" test used above. Like the
            // other files, a later match replaces an earlier one.
            foreach (var Datei in AnlagenDateien)
            {
                info = new FileInfo(Datei);
                var Auswahl = info.Name.ToLower();
                if (Auswahl.Contains(("listeas_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    FilePathListeAnlagenbuchhaltung = info.FullName;
                    try
                    {
                        // A read error shows a message and keeps the list's previous content,
                        // which is empty if nothing was read before. The path stays set, so the
                        // asset passes still run, over whatever the list holds.
                        StringTextFieldReaderListeAnlagenbuchhaltung = File.ReadAllLines(FilePathListeAnlagenbuchhaltung, encoding).ToList();
                    }
                    catch (Exception exc)
                    {
                        MessageBox.Show(exc.Message, "Hinweis Import Inventarstamm", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else if (Auswahl.Contains(("spiegeas_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    FilePathAnlagenspiegel = info.FullName;
                    try
                    {
                        // The mirror is loaded into StringTextFieldReader. This is the list that
                        // all five asset passes receive as their mirror.
                        StringTextFieldReader = File.ReadAllLines(FilePathAnlagenspiegel, encoding).ToList();
                    }
                    catch (Exception exc)
                    {
                        MessageBox.Show(exc.Message, "Hinweis Import Anlagenspiegel", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else if (Auswahl.Contains(("abgangas_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    FilePathListeAnlagenabgang = info.FullName;
                    try
                    {
                        // Only AnlagenbuchhaltungBewegungAbgang uses the disposal list, to find
                        // disposal dates and proceeds.
                        StringTextFieldReaderListeAnlagenabgang = File.ReadAllLines(FilePathListeAnlagenabgang, encoding).ToList();
                    }
                    catch (Exception exc)
                    {
                        MessageBox.Show(exc.Message, "Hinweis Import Anlagenabgang", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }
            // 1. Schritt Konten/Saldenliste

            if (!string.IsNullOrEmpty(SaldenPath)) { EinzelneKonten(SaldenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            // Konten also fills Dict_Beschriftungen. Saldenliste reads it later for account names,
            // so Konten must run before Saldenliste.
            if (!string.IsNullOrEmpty(KontoPath)) { Konten(KontoPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            // 2. Schritt Bewegungsdatensätze / Salden     
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Mode 0 builds bookings from the journal, and mode 1 builds them from the balance
                // list. Any other value imports no bookings. In mode 0, a missing journal also
                // imports none, and no message is shown.
                if (!string.IsNullOrEmpty(JournalPath)) { Buchungen(JournalPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            }
            // Buchungsaufbereitung aus Saldenliste
            else if (faktoren.Aufbereitung_Buchungssatz == 1 && !string.IsNullOrEmpty(SaldenPath))
            {
                Buchungen_Saldenliste(SaldenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Balances are always imported whenever the list exists, whatever the booking setting.
            // A missing list only shows a message, and the asset import still runs.
            if (!string.IsNullOrEmpty(SaldenPath))
            {
                // Saldenliste reads the same file as EinzelneKonten, prepared again through
                // PrepareData.
                Saldenliste(SaldenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            // Anlagenbuchhaltung             
            if (!string.IsNullOrEmpty(FilePathListeAnlagenbuchhaltung) && faktoren.Chk_Anlagenbuchhaltung == true)
            {
                // The five passes run in this fixed order over the same lists. Each pass parses
                // every asset row on its own, so a malformed row can raise a dialog in every pass.
                AnlagenbuchhaltungStamm(StringTextFieldReaderListeAnlagenbuchhaltung, StringTextFieldReader, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAfa(StringTextFieldReaderListeAnlagenbuchhaltung, StringTextFieldReader, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                // Additions and disposals also raise Anzahl_Inventar_Zugang and
                // Anzahl_Inventar_Abgang on faktoren. These counters are only ever increased here,
                // never reset.
                AnlagenbuchhaltungBewegungZugang(StringTextFieldReaderListeAnlagenbuchhaltung, StringTextFieldReader, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                // Only the disposal pass receives the disposal list, in addition to the asset list
                // and the mirror.
                AnlagenbuchhaltungBewegungAbgang(StringTextFieldReaderListeAnlagenbuchhaltung, StringTextFieldReader, StringTextFieldReaderListeAnlagenabgang, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungSumme(StringTextFieldReaderListeAnlagenbuchhaltung, StringTextFieldReader, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Fills Dict_Konten_Einzeln from column 0 of the balance list. Konten then imports only
        /// the chart accounts that appear in the balance list.
        /// </summary>
        private void EinzelneKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The dictionary is rebuilt on every run. It maps the normalized old account to the
            // converted account, for every account in the balance list.
            Dict_Konten_Einzeln = new Dictionary<string, string>();
            // Each row arrives as an array of tab-separated fields, indexed by column below. The
            // first row is the header.
            var ImportListe = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var DatensatzNr = 0;
            // Erste Zeile auslassen (Spaltenbezeichnung)
            foreach (var Import in ImportListe.Skip(1))
            {
                var Saldo = new Saldo();
                try
                {
                    Saldo.AltKonto = Import[0].Replace("\"", "");
                    // Parsing through double and back removes leading zeros, so "01200" and "1200"
                    // become the same key. Konten uses the same normalization before its lookups.
                    if (double.TryParse(Saldo.AltKonto, out var d))
                        Saldo.AltKonto = d.ToString();
                    // Convert.ToInt64 accepts only whole numbers, so an old account such as
                    // "1200.5" throws and goes to the row dialog. Example: "01200" becomes "1200",
                    // and a converted "1200.5" is cut to "1200" below.
                    Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(Saldo.AltKonto).ToString(), faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                    var KontoTrenner = Saldo.KONTO.Split('.');
                    // A converted number like "1200.5" carries a sub-account after the dot. Only
                    // the main account is kept as the value.
                    if (KontoTrenner.Length > 1)
                    {
                        Saldo.KONTO = KontoTrenner[0];
                    }

                    // Only the key pair enters the dictionary. The Saldo object itself is not
                    // stored anywhere.
                    Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);
                    // The first row for an old account decides its value. Later duplicates are
                    // ignored without a message.
                    if (Dict_Konten_Einzeln.ContainsKey(Saldo.AltKonto) == false) { Dict_Konten_Einzeln.Add(Saldo.AltKonto, Saldo.KONTO); }
                }
                catch (Exception ext)
                {
                    // If the user confirms, the row is skipped. Otherwise reading stops, and the
                    // dictionary stays partly filled. DatensatzNr is never incremented here, so
                    // the error always reports record 0.
                    if (Saldo.ErrorResult(ext, DatensatzNr).ToString() == "OK") { continue; } else { return; }
                }
            }

            ImportListe.Clear();
        }

        /// <summary>
        /// This imports the chart as G/L, debtor and creditor masters, classified by the number
        /// ranges in faktoren. Row errors let the user skip the row or stop the import.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var ImportListe = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            // Unlike EinzelneKonten, this counter goes up by one per data row from 1. The dialog
            // therefore names the row after the header.
            var DatensatzNr = 0;
            // Erste Zeile auslassen (Spaltenbezeichnung)
            foreach (var Import in ImportListe.Skip(1))
            {

                // New objects for each row. The Personenkonto holds both debtors and creditors,
                // and only its TypKonto tells them apart.
                var SachKonto = new Sachkonto();
                var UnterKonto = new Unterkonto();
                var Debitoren = new Personenkonto();
                DatensatzNr += 1;
                try
                {
                    // Master records are dated at the fiscal-year start and carry the new client
                    // number.
                    SachKonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    SachKonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    SachKonto.AltKonto = Import[0].Replace("\"", "");
                    // Uses the same double normalization as EinzelneKonten, so "01200" in the
                    // chart finds the key "1200" from the balance list.
                    if (double.TryParse(SachKonto.AltKonto, out var d))
                        SachKonto.AltKonto = d.ToString();
                    // wenn es die Saldenliste gibt
                    if (Dict_Konten_Einzeln.Count > 0)
                    {
                        // A chart row whose account is not in the balance list is skipped without
                        // a message and reaches no hint list.
                        if (Dict_Konten_Einzeln.ContainsKey(SachKonto.AltKonto))
                        {

                            // Kontokürzel mit Neu Kontoplan prüfen
                            SachKonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(SachKonto.AltKonto, faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                            SachKonto.KURZBEZ = Import[1].Replace("\"", "");
                            SachKonto.BEZEICHNUNG = Import[1].Replace("\"", "");
                            var KontoTrenner = SachKonto.KONTO.Split('.');
                            // For a sub-account, the main account keeps no name. The name goes to
                            // the sub-account record instead. That record is only added for G/L
                            // accounts, whose SATZARTUKTO is then "UK".
                            if (KontoTrenner.Length > 1)
                            {
                                // Example: a converted "1200.5" keeps "1200" as the G/L account
                                // and passes "5" to the sub-account, together with the row's name.
                                SachKonto.KONTO = KontoTrenner[0];
                                // Mandant_Nummer_Neu must be a whole number, or this throws into
                                // the row dialog.
                                UnterKonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontoTrenner[1], SachKonto.BEZEICHNUNG, KontoTrenner[0]);
                                SachKonto.KURZBEZ = "";
                                SachKonto.BEZEICHNUNG = "";
                            }

                            // A converted number that is not numeric is rejected into the hint
                            // list when no chart-of-accounts change is active. When a change is
                            // active, the row is only skipped, because the extension routine has
                            // already reported it.
                            if (double.TryParse(SachKonto.KONTO, out d))
                            {
                                SachKonto.Sachkonto_Nummern_Erweitern(SachKonto, faktoren);
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    SachKonto.Abgelehnt = true;
                                    // Liste_Hinweis_Konten_Kontenplan is reached through the type
                                    // name, so it is shared by all imports in the process. Nothing
                                    // here clears it.
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(SachKonto);
                                    // continue leaves the row before its name enters
                                    // Dict_Beschriftungen, so a rejected account gets no name in
                                    // the balance list.
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    // aus ErrorMeldung im "Sachkonto_Nummern_Erweitern" entnommen
                                    continue;
                                }
                            }

                            // The first name per new account wins. A later chart row that maps to
                            // the same account keeps the earlier label for the balance list.
                            if (!Dict_Beschriftungen.ContainsKey(SachKonto.KONTO))
                            {
                                Dict_Beschriftungen.Add(SachKonto.KONTO, SachKonto.KURZBEZ);
                            }

                            // The account type is decided from the old number times the G/L
                            // multiplier, compared with the new debtor and creditor ranges.
                            // Example: multiplier 10 and old 1200 give 12000. That is G/L when it
                            // is below the first debtor number. Above the G/L end and below the
                            // first creditor number it is a debtor. Everything else is a creditor.
                            if (Convert.ToInt64(SachKonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                            {
                                SachKonto.TypKonto = "S";
                                // A G/L master is added after its number was extended. Its
                                // sub-account record follows only when the lookup above filled it.
                                thirdPartyProvidersImport.ListeStammSachkonten.Add(SachKonto);
                                if (UnterKonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(UnterKonto); } // Wird hauptsächlich in der Personalwirtschaft verwendet. Personalstamm verwendet  Unterkonten für die Lohnnummer       
                            }
                            else if (Convert.ToInt64(SachKonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(SachKonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                            {
                                // The old number is already normalized, so this second TryParse
                                // leaves it unchanged.
                                Debitoren.AltKonto = SachKonto.AltKonto;

                                if (double.TryParse(Debitoren.AltKonto, out d))
                                    Debitoren.AltKonto = d.ToString();

                                // Person accounts use their own converter, not the chart converter
                                // used for G/L accounts.
                                Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitoren.AltKonto, faktoren.KrWechselAktiv);
                                // The multiplier applies only when it is above 1. Example: a
                                // converted "10001" with multiplier 10 gives "100010". A
                                // non-numeric result throws into the row dialog.
                                if (faktoren.Multiplikator_Personenkonten > 1L)
                                    Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                                // A debtor is only accepted when the multiplied person account
                                // falls inside the new debtor range. If it falls outside, the user
                                // chooses to skip the row (OK) or stop the whole chart import.
                                if (Convert.ToInt64(Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // Any answer other than OK ends the chart import. It also
                                    // skips the sorting at the end of the method, so the G/L and
                                    // sub-account lists stay in file order.
                                    if (Debitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitoren);
                                        continue;
                                    }
                                    else { return; }
                                }

                                Debitoren.KURZBEZ = Import[1].Replace("\"", "");
                                Debitoren.BEZEICHNUNG = Import[1].Replace("\"", "");
                                Debitoren.TypKonto = "D";
                                // Debtors keep the chart name as both short name and full name and
                                // are marked "D".
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitoren);
                            }
                            else
                            {
                                Debitoren.AltKonto = SachKonto.AltKonto;

                                if (double.TryParse(Debitoren.AltKonto, out d))
                                    Debitoren.AltKonto = d.ToString();

                                Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitoren.AltKonto, faktoren.KrWechselAktiv);
                                if (faktoren.Multiplikator_Personenkonten > 1L)
                                    Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                                // Creditors are checked the same way against the creditor range.
                                // With a range of 70000 to 99999, the value 100010 lies outside
                                // and brings up the dialog.
                                if (Convert.ToInt64(Debitoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (Debitoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitoren);
                                        continue;
                                    }
                                    else { return; }
                                }

                                Debitoren.KURZBEZ = Import[1].Replace("\"", "");
                                Debitoren.BEZEICHNUNG = Import[1].Replace("\"", "");
                                Debitoren.TypKonto = "K";
                                // Creditors are marked "K". The same Personenkonto type is used as
                                // for debtors.
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(Debitoren);
                            }
                        }
                    }
                    else
                    {
                        // Kontokürzel mit Neu Kontoplan prüfen
                        SachKonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(SachKonto.AltKonto, faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                        // Without a balance list, every chart row is imported. The steps mirror
                        // the branch above, except for the range checks on person accounts.
                        SachKonto.KURZBEZ = Import[1].Replace("\"", "");
                        SachKonto.BEZEICHNUNG = Import[1].Replace("\"", "");
                        var KontoTrenner = SachKonto.KONTO.Split('.');
                        if (KontoTrenner.Length > 1)
                        {
                            SachKonto.KONTO = KontoTrenner[0];
                            UnterKonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontoTrenner[1], SachKonto.BEZEICHNUNG, KontoTrenner[0]);
                            SachKonto.KURZBEZ = "";
                            SachKonto.BEZEICHNUNG = "";
                        }

                        if (double.TryParse(SachKonto.KONTO, out d))
                        {
                            SachKonto.Sachkonto_Nummern_Erweitern(SachKonto, faktoren);
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                SachKonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(SachKonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                // aus ErrorMeldung im "Sachkonto_Nummern_Erweitern" entnommen
                                continue;
                            }
                        }

                        if (!Dict_Beschriftungen.ContainsKey(SachKonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(SachKonto.KONTO, SachKonto.KURZBEZ);
                        }

                        // The same classification as above. It uses the old number times the G/L
                        // multiplier, not the converted number.
                        if (Convert.ToInt64(SachKonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            SachKonto.TypKonto = "S";
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(SachKonto);
                            // A sub-account record is only added next to its G/L master, never for
                            // debtors or creditors.
                            if (UnterKonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(UnterKonto); } // Wird hauptsächlich in der Personalwirtschaft verwendet. Personalstamm verwendet  Unterkonten für die Lohnnummer       
                        }
                        else if (Convert.ToInt64(SachKonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(SachKonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            Debitoren.AltKonto = SachKonto.AltKonto;
                            if (double.TryParse(Debitoren.AltKonto, out d))
                                Debitoren.AltKonto = d.ToString();
                            Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitoren.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1L)
                                Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                            // Without a balance list, debtor and creditor numbers are not checked
                            // against the new ranges, so out-of-range numbers are kept.
                            Debitoren.KURZBEZ = Import[1].Replace("\"", "");
                            Debitoren.BEZEICHNUNG = Import[1].Replace("\"", "");
                            Debitoren.TypKonto = "D";
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitoren);
                        }
                        else
                        {
                            Debitoren.AltKonto = SachKonto.AltKonto;
                            if (double.TryParse(Debitoren.AltKonto, out d))
                                Debitoren.AltKonto = d.ToString();
                            Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitoren.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1L)
                                Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                            Debitoren.KURZBEZ = Import[1].Replace("\"", "");
                            Debitoren.BEZEICHNUNG = Import[1].Replace("\"", "");
                            Debitoren.TypKonto = "K";
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(Debitoren);
                        }
                    }
                }
                catch (Exception exz)
                {
                    // OK skips the row. Any other answer stops the import and also skips the
                    // sorting below.
                    if (SachKonto.ErrorResult(exz, DatensatzNr).ToString() == "OK") { continue; } else { return; }
                }
            }

            // The chart accounts are sorted numerically. Distinct then works on object identity
            // unless Sachkonto overrides equality, so duplicate account numbers may remain.
            var jkl = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = jkl.ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            var kkk = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
            // Sub-accounts are sorted numerically by KONTO only. Unlike the G/L list, they do not
            // go through Distinct.
            thirdPartyProvidersImport.ListeStammUnterkonten = kkk.ToList();
        }

        /// <summary>
        /// This converts journal rows into bookings. It adds up to two extra tax bookings per row
        /// when tax accounts are present.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var ImportListe = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var DatensatzNr = 0;
            // Erste Zeile auslassen (Spaltenbezeichnung)            
            foreach (var Import in ImportListe.Skip(1))
            {
                // One Unterkonto object per row is passed to every account lookup of that row,
                // including both tax bookings.
                var Buchung = new Buchung();
                var Unterkonto = new Unterkonto();
                DatensatzNr += 1;
                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // 1     Buchnr                          Nummer schreiben
                    Buchung.Buchungssatznummer = Import[0].Replace("\"", "");

                    // Column 7 is the account and column 9 is the contra account. An empty account
                    // falls back to the clearing account. Numbers are normalized through double,
                    // which also removes leading zeros.
                    Buchung.AltKonto = Import[7].Replace("\"", "");
                    // An empty account becomes the clearing account number. That number then goes
                    // through the same skip check and conversion as any other account.
                    if (Buchung.AltKonto == string.Empty)
                        Buchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    else if (double.TryParse(Buchung.AltKonto, out var d))
                        Buchung.AltKonto = d.ToString();

                    // Kontonummer Prüfung
                    var SkrCheck = false;
                    // A numeric account is checked in its whole-number form, and anything else is
                    // checked as text.
                    if (double.TryParse(Buchung.AltKonto, out var d1))
                        SkrCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); // darf nur numerisch sein
                    else
                        SkrCheck = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                    // Accounts on the skip list are dropped before any conversion, so they never
                    // reach the hint lists.
                    if (SkrCheck)
                        continue;

                    // The result is turned into text to fit KONTO. Abgelehnt, read right after,
                    // tells whether the conversion accepted the account.
                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    // The conversion may flag the booking as rejected. It is then listed for
                    // review instead of imported. The contra account is checked the same way after
                    // it is converted.
                    if (Buchung.Abgelehnt == true)
                    {
                        // Liste_Hinweis_Konten_Buchungen is reached through the type name as well.
                        // Rejected bookings therefore collect across imports in the process.
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    // Column 9 is the contra account. An empty value falls back to the clearing
                    // account in the same way.
                    Buchung.AltGegenkonto = Import[9].Replace("\"", "");
                    if (Buchung.AltGegenkonto == string.Empty)
                        Buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    else if (double.TryParse(Buchung.AltGegenkonto, out var d2))
                        Buchung.AltGegenkonto = d2.ToString();
                    Buchung.GEGENKONTO = Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    // Ermitelb Datum wie in Lexware ermittelt
                    if (Import.Length >= 18)
                    {
                        // When column 18 holds a fiscal month, the booking date comes from
                        // faktoren.BuchungsMonat. Any failure on that path, including a missing or
                        // non-numeric month, falls back to the document date in the catch.
                        try
                        {
                            // Example: "3" gives fiscal month 3, and the booking date is the date
                            // BuchungsMonat returns for month 3.
                            Buchung.WjMonat = Convert.ToInt32(Import[18].Replace("\"", ""));
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            // The calendar month and year are taken from the booking date itself,
                            // so they can differ from the fiscal month.
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // normales Belegdatum aus Lexware gesplittet in tt.mm.jj jetzt tt.mm.jjjj einfach umdrehen jjmmtt -> ttmmjjjj
                            var belegDatum = Import[3].Replace("\"", "").Split('.');
                            // Column 3 is split at its dots. "15.03.21" gives day "15", month "03"
                            // and year "21", stored as "15.03.2021".
                            var BelegdatumTag = belegDatum[0];
                            var BelegdatumMonat = belegDatum[1];
                            var BelegdatumJahr = belegDatum[2];
                            Buchung.BELEGDATUM = BelegdatumTag + "." + BelegdatumMonat + "." + "20" + BelegdatumJahr; //wird geprüft in der Bewegung
                        }
                        catch
                        {
                            // falsch angelegtes Datum überspeist
                            var belegDatum = Import[3].Replace("\"", "").Split('.');
                            // A document date without two dots throws again here, outside any
                            // local try, and goes to the row dialog.
                            var BelegdatumTag = belegDatum[0];
                            var BelegdatumMonat = belegDatum[1];
                            var BelegdatumJahr = belegDatum[2];
                            Buchung.BELEGDATUM = BelegdatumTag + "." + BelegdatumMonat + "." + "20" + BelegdatumJahr; //wird geprüft in der Bewegung
                                                                                                                      // Buchungsdatumtag kommt aus der Tabelle     
                            Buchung.BUCHUNGSDATUMTAG = Buchung.BELEGDATUM;
                            // kommt aus Lexware
                            Buchung.WjMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month;
                            // On this fallback the booking date equals the document date, so the
                            // fiscal month is the document's calendar month.
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                    }
                    else
                    {
                        // normales Belegdatum aus Lexware gesplittet in tt.mm.jj jetzt tt.mm.jjjj einfach umdrehen jjmmtt -> ttmmjjjj
                        var belegDatum = Import[3].Replace("\"", "").Split('.');
                        // Rows with fewer columns have no fiscal-month column, so the document
                        // date also serves as the booking date.
                        var BelegdatumTag = belegDatum[0];
                        var BelegdatumMonat = belegDatum[1];
                        var BelegdatumJahr = belegDatum[2];
                        Buchung.BELEGDATUM = BelegdatumTag + "." + BelegdatumMonat + "." + "20" + BelegdatumJahr; //wird geprüft in der Bewegung
                                                                                                                  // Buchungsdatumtag kommt nicht aus Lexware deshalb jetzt aus dem Belegdatum
                        Buchung.BUCHUNGSDATUMTAG = Buchung.BELEGDATUM;
                        // kommt aus Lexware
                        Buchung.WjMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month;
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    // neue Prüfung welche Datum genommen wird
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    // Column 4 is the voucher number, kept as text.
                    Buchung.BELEGNR = Import[4].Replace("\"", "");
                    // Semicolons are removed from the booking text, because they would break a
                    // semicolon-separated output.
                    Buchung.BUCHUNGSTEXT = Import[5].Replace("\"", "").Replace(";", "");
                    // Column 6 is the amount. An empty or non-numeric value throws into the row
                    // dialog before the zero check further down.
                    Buchung.BETRAG = Convert.ToDouble(Import[6].Replace("\"", ""));
                    // Columns 8 and 10 are the debit and credit amounts, and an empty field counts
                    // as 0.
                    if (string.IsNullOrEmpty(Import[8].Replace("\"", "")))
                    {
                        Buchung.BetragSoll = 0d;
                    }
                    else
                    {
                        Buchung.BetragSoll = Convert.ToDouble(Import[8].Replace("\"", ""));
                    }

                    if (string.IsNullOrEmpty(Import[10].Replace("\"", "")))
                    {
                        Buchung.BetragHaben = 0d;
                    }
                    else
                    {
                        Buchung.BetragHaben = Convert.ToDouble(Import[10].Replace("\"", ""));
                    }

                    // Bookings with an amount of zero are dropped after all parsing. This way
                    // malformed zero rows still surface as errors above.
                    if (Buchung.BETRAG == 0d)
                        continue;

                    // Column 15 is the first cost center. An empty value leaves no first cost
                    // center on the booking.
                    if (string.IsNullOrEmpty(Import[15].Replace("\"", "")))
                    {
                        Buchung.KOST1 = "";
                        Buchung.GKOST1 = Buchung.KOST2;

                    }
                    else
                    {
                        // Example: "120" stays "120" on both sides, while "Vertrieb" becomes
                        // "99999" with an empty contra cost center.
                        Buchung.KOST1 = Import[15].Replace("\"", "");
                        Buchung.GKOST1 = Buchung.KOST1;
                        long a = 0;
                        // A non-numeric cost center is replaced by "99999", and its contra cost
                        // center is cleared. Numeric values are kept unchanged.
                        if (long.TryParse(Buchung.KOST1, out a))
                        {
                            Buchung.KOST1 = Buchung.KOST1;
                            Buchung.GKOST1 = Buchung.KOST1;
                        }
                        else
                        {
                            Buchung.KOST1 = "99999";
                            Buchung.GKOST1 = "";
                        }
                    }

                    // Column 16, the second cost center, follows the same rules as column 15.
                    if (string.IsNullOrEmpty(Import[16].Replace("\"", "")))
                    {
                        Buchung.KOST2 = "";
                        Buchung.GKOST2 = Buchung.KOST2;
                    }
                    else
                    {
                        Buchung.KOST2 = Import[16].Replace("\"", "");
                        Buchung.GKOST2 = Buchung.KOST2;
                        long a = 0;
                        if (long.TryParse(Buchung.KOST2, out a))
                        {
                            Buchung.KOST2 = Buchung.KOST2;
                            Buchung.GKOST2 = Buchung.KOST2;
                        }
                        else
                        {
                            Buchung.KOST2 = "99999";
                            Buchung.GKOST2 = "";
                        }
                    }

                    // The cost-center mapping runs after the "99999" replacement. A mapping entry
                    // for "99999" would therefore catch every non-numeric cost center.
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchung.KOST1))
                    {
                        // The mapped value replaces both sides. An empty cost center is looked up
                        // too, so a mapping for the empty string would fill it.
                        Buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchung.KOST1];
                        Buchung.GKOST1 = Buchung.KOST1;
                    }

                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(Buchung.KOST2))
                    {
                        Buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[Buchung.KOST2];
                        Buchung.GKOST2 = Buchung.KOST2;
                    }

                    // Columns 11 to 14 describe up to two tax postings: an account (11 or 13) with
                    // an amount (12 or 14). Each posting account goes through the same account
                    // conversion, and only its main account is kept.
                    var bwa = "";
                    if (!string.IsNullOrEmpty(Import[11].Replace("\"", "")))
                    {
                        // Column 11 must be a whole number. A non-numeric value throws before the
                        // main booking is added, so the whole row, main booking included, goes to
                        // the row dialog.
                        bwa = Convert.ToInt64(Import[11].Replace("\"", "")).ToString();
                        bwa = kontenrahmen_Alt.Konverter_Konto_Buchungen(bwa, faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                        // Example: a converted "1234.5" keeps "1234". No sub-account is recorded
                        // for the tax account itself.
                        var Splitter = bwa.Split('.');
                        if (Splitter.Length > 1)
                            bwa = Splitter[0];
                    }

                    var ust_a = "";
                    // Column 12 is kept as text. It is converted only when the tax booking is
                    // built, after the main booking was already added.
                    if (!string.IsNullOrEmpty(Import[12].Replace("\"", "")))
                        ust_a = Import[12].Replace("\"", "");

                    var bwa_2 = "";
                    if (!string.IsNullOrEmpty(Import[13].Replace("\"", "")))
                    {
                        // Column 13 follows the rules of column 11: whole number, conversion, then
                        // main account only.
                        bwa_2 = Convert.ToInt64(Import[13].Replace("\"", "")).ToString();
                        bwa_2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(bwa_2, faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                        var Splitter = bwa_2.Split('.');
                        if (Splitter.Length > 1)
                            bwa_2 = Splitter[0];
                    }

                    var ust_2 = "";
                    // Column 14 holds the second tax amount, kept as text like column 12.
                    if (!string.IsNullOrEmpty(Import[14].Replace("\"", "")))
                        ust_2 = Import[14].Replace("\"", "");

                    // Split bei größer 18 wegen Datum sonst bei kleiner 18
                    if (faktoren.Dokumente_Aufbereiten == true)
                    {
                        if (Import.Length >= 18)
                        {
                            // Column 17 is the search text for the document link. It is stored
                            // even when no document target applies, while BELEGLINK is set only
                            // below.
                            Buchung.SuchstringBelegLink = Import[17].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Buchung.SuchstringBelegLink))
                            {
                                // Document links are only taken when exactly one of the listed
                                // document targets applies. For the file system target, the
                                // workstation software name must also match.
                                if (faktoren.Dokumente_Filesystem == 1)   // Dokumenten Provider = 1 im Klartext ist 2
                                {
                                    // The workstation software name is compared in lowercase, so
                                    // its casing in the settings does not matter.
                                    if (faktoren.ZalvoVo.ToLower() == "addison")
                                        Buchung.BELEGLINK = Buchung.SuchstringBelegLink;
                                    else if (faktoren.ZalvoVo.ToLower() == "akte")
                                        Buchung.BELEGLINK = Buchung.SuchstringBelegLink;
                                }
                                else if (faktoren.Dokumente_SBA == 1)
                                    Buchung.BELEGLINK = Buchung.SuchstringBelegLink;
                                else if (faktoren.Dokumente_Docuware == 1)
                                    Buchung.BELEGLINK = Buchung.SuchstringBelegLink;
                            }
                        }
                    }

                    // Kontotyp prüfen
                    Buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchung.AltKonto), faktoren);
                    // Both type checks need whole numbers. A non-numeric old account or contra
                    // account throws here into the row dialog.
                    Buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchung.AltGegenkonto), faktoren);
                    // A booking that touches any of the three opening-balance accounts is marked
                    // as opening balance "7". Its amount is copied to BetragSaldovortrag. All
                    // other bookings are marked "4".
                    if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.BetragSaldovortrag = Buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.BetragSaldovortrag = Buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.BetragSaldovortrag = Buchung.BETRAG;
                    }
                    else
                    {
                        Buchung.BUCHUNGSSL = "4";
                    }

                    // The main booking is added before the tax bookings. A tax amount of zero
                    // later only skips its own extra booking.
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);

                    // A tax booking is built only when column 11 named an account.
                    if (!string.IsNullOrEmpty(bwa))
                    {
                        // The tax booking copies the main booking and then replaces the account
                        // with the tax account. Its contra account is the original account from
                        // column 7, converted again.
                        var Buchung_Bwa = new Buchung(Buchung);
                        // The tax booking's old account is "0" and UKONTO_KONTO is cleared before
                        // the extension routine runs on the tax account.
                        Buchung_Bwa.AltKonto = "0";
                        Buchung_Bwa.KONTO = bwa;
                        Buchung_Bwa.UKONTO_KONTO = "";
                        Buchung_Bwa.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Buchung_Bwa.KONTO), Buchung_Bwa.AltKonto, faktoren);

                        // An empty column 12 throws here. The main booking is already in
                        // ListeBuchung and stays there, while the row dialog decides about the
                        // rest of the file.
                        Buchung_Bwa.BETRAG = Convert.ToDouble(ust_a);
                        // A zero first tax amount only skips this tax posting. The second
                        // tax posting of that row is still built.
                        if (Buchung_Bwa.BETRAG != 0d)
                        {
                            // Column 7 is read again from the row, not taken from the normalized
                            // AltKonto. An empty value uses the clearing account.
                            if (string.IsNullOrEmpty(Import[7].Replace("\"", "")))
                            {
                                Buchung_Bwa.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            }
                            else
                            {
                                // Example: "01200" becomes "1200" before the conversion.
                                Buchung_Bwa.GEGENKONTO = Convert.ToString(Convert.ToInt64(Import[7].Replace("\"", "")));
                            }

                            Buchung_Bwa.AltGegenkonto = "0";
                            Buchung_Bwa.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(Buchung_Bwa.GEGENKONTO, faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                            var KontoTrenner = Buchung_Bwa.GEGENKONTO.Split('.');
                            // A converted contra account with a dot goes through the sub-account
                            // lookup. The booking then carries the main account and the
                            // sub-account number separately.
                            if (KontoTrenner.Length > 1)
                            {
                                Unterkonto.UnterkontoBuchungErmitteln(KontoTrenner[0], KontoTrenner[1]);
                                Buchung_Bwa.UKONTO_GKONTO = Unterkonto.UKTO_KONTONR;
                                Buchung_Bwa.GEGENKONTO = Unterkonto.KONTO;
                            }

                            Buchung_Bwa.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(Buchung_Bwa.GEGENKONTO), Buchung_Bwa.AltGegenkonto, faktoren);

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung_Bwa);
                        }
                    }

                    // The second tax booking is built from columns 13 and 14 in the same way as
                    // the first.
                    if (!string.IsNullOrEmpty(bwa_2))
                    {
                        var Buchung_Bwa = new Buchung(Buchung);
                        Buchung_Bwa.AltKonto = "0";
                        Buchung_Bwa.KONTO = bwa_2;
                        Buchung_Bwa.UKONTO_KONTO = "";
                        Buchung_Bwa.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Buchung_Bwa.KONTO), Buchung_Bwa.AltKonto, faktoren);

                        // The second tax amount is negated. With ust_2 = "19.00" the booking
                        // amount is -19.00. Its contra account is the original contra account from
                        // column 9.
                        Buchung_Bwa.BETRAG = Convert.ToDouble(ust_2) * -1d;
                        // A zero amount ends the row here. Nothing else remains to be built for
                        // it.
                        if (Buchung_Bwa.BETRAG == 0d)
                            continue;

                        if (string.IsNullOrEmpty(Import[9].Replace("\"", "")))
                        {
                            Buchung_Bwa.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        else
                        {
                            // Column 9 is read again, with the clearing account as the fallback
                            // for an empty value.
                            Buchung_Bwa.GEGENKONTO = Convert.ToString(Convert.ToInt64(Import[9].Replace("\"", "")));
                        }

                        Buchung_Bwa.AltGegenkonto = "0";
                        Buchung_Bwa.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(Buchung_Bwa.GEGENKONTO, faktoren.KrWechselAktiv); // Umstellung entsprechend Faktoren
                        var KontoTrenner = Buchung_Bwa.GEGENKONTO.Split('.');
                        if (KontoTrenner.Length > 1)
                        {
                            Unterkonto.UnterkontoBuchungErmitteln(KontoTrenner[0], KontoTrenner[1]);
                            Buchung_Bwa.UKONTO_GKONTO = Unterkonto.UKTO_KONTONR;
                            Buchung_Bwa.GEGENKONTO = Unterkonto.KONTO;
                        }

                        Buchung_Bwa.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(Buchung_Bwa.GEGENKONTO), Buchung_Bwa.AltGegenkonto, faktoren);

                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung_Bwa);
                    }
                }
                catch (Exception exc)
                {
                    // DatensatzNr counts data rows from 1, so the error dialog reports the row
                    // after the header.
                    if (Buchung.ErrorResult(exc, (long)DatensatzNr).ToString() == "OK") { continue; } else { return; }
                }
            }

            ImportListe.Clear();
        }

        /// <summary>
        /// This builds bookings from balance rows instead of the journal. Each row gives up to
        /// three bookings: an opening balance, a debit movement and a credit movement.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var ImportListe = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var DatensatzNr = 0;
            // The header row is skipped, and each later row describes one account.
            foreach (var Import in ImportListe.Skip(1))
            {
                var Saldo = new Saldo();
                var Buchung = new Buchung();
                var Unterkonto = new Unterkonto();
                // The booking circle is always 0 for bookings built from balances.
                int BuTable = 0;
                string AltKonto = string.Empty;
                string Konto = string.Empty;
                string Unterkonto_Konto = string.Empty;
                try
                {
                    // prüfen ob das Konto in der Saldenliste zu finden ist 
                    Buchung.AltKonto = Import[0].Replace("\"", "");
                    // Same rules as in Buchungen: an empty account becomes the clearing account,
                    // and numbers lose their leading zeros.
                    if (Buchung.AltKonto == string.Empty)
                        Buchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    else if (double.TryParse(Buchung.AltKonto, out var d))
                        Buchung.AltKonto = d.ToString();
                    bool SkrCheck = false;
                    if (double.TryParse(Buchung.AltKonto, out var d1))
                        SkrCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()); // darf nur numerisch sein
                    else
                        SkrCheck = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                    // Skipped accounts produce no opening or movement booking at all.
                    if (SkrCheck)
                        continue;

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    // Kontonr sichern wegen Unterkonto.UnterkontoBuchungErmitteln(KontoTrenner(0), KontoTrenner(1)) Wertänderung
                    AltKonto = Buchung.AltKonto;
                    // Saved now because each booking below starts from a fresh Buchung and
                    // Unterkonto. Only these three values carry over from the conversion.
                    Konto = Buchung.KONTO;
                    Unterkonto_Konto = Buchung.UKONTO_KONTO;
                    // Rows for the opening-balance accounts themselves are skipped. Otherwise they
                    // would be booked against themselves.
                    if (Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        continue;
                    // Columns 3 and 4 are the opening debit and credit. An empty value throws into
                    // the row dialog.
                    Saldo.EbSoll = Convert.ToDouble(Import[3].Replace("\"", ""));
                    Saldo.EbHaben = Convert.ToDouble(Import[4].Replace("\"", ""));
                    // The opening balance is debit minus credit, rounded to cents. Example:
                    // 1,500.00 debit and 200.00 credit give 1,300.00.
                    Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);

                    // An opening balance of exactly 0 after rounding adds no opening booking.
                    if (Saldo.EbSaldo != 0d)
                    {
                        // A fresh Buchung for each booking keeps the up to three bookings of a row
                        // apart in ListeBuchung. The first Buchung only served the conversion.
                        Buchung = new Buchung();
                        Unterkonto = new Unterkonto();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.BUCHUNGSKREIS = BuTable;
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.AltKonto = AltKonto;
                        Buchung.KONTO = Konto;
                        Buchung.UKONTO_KONTO = Unterkonto_Konto;
                        // The contra opening-balance account is chosen by range. The G/L range
                        // uses the G/L multiplier, while the debtor range uses the person-account
                        // multiplier. Anything in neither range is booked against the creditor
                        // opening-balance account.
                        if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Example: with G/L multiplier 1 and a G/L range ending at 9999, old
                            // account 1200 is booked against the G/L opening account. With person
                            // multiplier 1 and a debtor range of 10000 to 69999, old account 10001
                            // goes to the debtor opening account.
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        // The signed balance is booked: positive for a debit opening, negative for
                        // a credit opening.
                        Buchung.BETRAG = Saldo.EbSaldo;
                        // Opening-balance bookings fall in fiscal month 1. The voucher number is
                        // "<account>_1".
                        Buchung.WjMonat = 1;
                        // BuchungsMonat(1) gives the date of the first fiscal month, and the
                        // voucher date equals it.
                        Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        // Example: account "1200" gives the voucher number "1200_1".
                        Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                        Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }

                    // Column 5 is the debit movement of the year. An empty value throws into the
                    // row dialog.
                    Saldo.JvkzSoll = Convert.ToDouble(Import[5].Replace("\"", ""));
                    if (Saldo.JvkzSoll != 0d)
                    {
                        Buchung = new Buchung();
                        Unterkonto = new Unterkonto();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.BUCHUNGSKREIS = BuTable;
                        // Movements are marked "4" like ordinary journal bookings, while the
                        // opening booking above is marked "7".
                        Buchung.BUCHUNGSSL = "4";
                        Buchung.AltKonto = AltKonto;
                        Buchung.KONTO = Konto;
                        Buchung.UKONTO_KONTO = Unterkonto_Konto;
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchung.BETRAG = Saldo.JvkzSoll;
                        // Debit and credit movements are each booked once against the clearing
                        // account, in the month given by Saldo_LetzterMonat_WjMonat. The credit
                        // movement is negated, so a credit of 300 becomes -300.
                        Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);
                        Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        // The voucher number uses the month from Saldo_LetzterMonat_WjMonat, for
                        // example "1200_12" when that month is 12.
                        Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                        Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }

                    // Column 6 is the credit movement of the year, booked with its sign reversed.
                    Saldo.JvkZHaben = Convert.ToDouble(Import[6].Replace("\"", ""));
                    if (Saldo.JvkZHaben != 0d)
                    {
                        Buchung = new Buchung();
                        Unterkonto = new Unterkonto();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.BUCHUNGSKREIS = BuTable;
                        Buchung.BUCHUNGSSL = "4";
                        Buchung.AltKonto = AltKonto;
                        Buchung.KONTO = Konto;
                        Buchung.UKONTO_KONTO = Unterkonto_Konto;
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchung.BETRAG = Saldo.JvkZHaben * -1d;
                        Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);
                        Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                        Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                }
                catch (Exception exc)
                {
                    // DatensatzNr is never incremented here, so errors always report record 0.
                    if (Buchung.ErrorResult(exc, DatensatzNr).ToString() == "OK") { continue; } else { return; }
                }
            }

            ImportListe.Clear();
        }

        /// <summary>
        /// This imports the year balances for each account into the G/L, debtor and creditor
        /// balance lists.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var ImportListe = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var DatensatzNr = 0;
            // Every data row becomes exactly one Saldo in one of three lists, unless it fails and
            // the user skips it.
            foreach (var Import in ImportListe.Skip(1))
            {
                var Saldo = new Saldo();
                try
                {
                    // Balances are dated at the fiscal-year end and carry the clearing account as
                    // their contra account.
                    Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // 1     Kontonummer                     

                    Saldo.AltKonto = Import[0].Replace("\"", "");

                    // Kontonummer Prüfung
                    Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(Saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    // Only the main account is kept, and a sub-account part after the dot is
                    // dropped. Example: "1200.5" gives "1200".
                    var KontoTrenner = Saldo.KONTO.Split('.');
                    if (KontoTrenner.Length > 1)
                    {
                        Saldo.KONTO = KontoTrenner[0];
                    }

                    Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);

                    // 7     Eb-Soll
                    Saldo.EbSoll = Convert.ToDouble(Import[3].Replace("\"", ""));

                    // 8     Eb-Haben                    
                    Saldo.EbHaben = Convert.ToDouble(Import[4].Replace("\"", ""));

                    // 9     Eb-Saldo                    
                    Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);

                    // 9.1    JVKZ Soll           
                    Saldo.JvkzSoll = Convert.ToDouble(Import[5].Replace("\"", ""));

                    // 9.2    JVKZ Haben           
                    Saldo.JvkZHaben = Convert.ToDouble(Import[6].Replace("\"", ""));

                    // 9.3    JVKZ Saldo          
                    Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2);

                    // Saldo Letzter Monat wegen falschen MonatsSalden im Buchungssatz in entsprechenden Klassen auch alle Jvkz einlesen
                    Saldo.SaldoLetzterMonat(Saldo.JvkzSoll, Saldo.JvkZHaben, faktoren);

                    // 11    SalJr-Soll           
                    Saldo.SaldoJahrSoll = Convert.ToDouble(Import[9].Replace("\"", ""));

                    // 12    SalJr-Haben            
                    Saldo.SaldoJahrHaben = Convert.ToDouble(Import[10].Replace("\"", ""));

                    // 13    SalJr-Saldo          
                    Saldo.EndSaldo = Math.Round(Saldo.SaldoJahrSoll - Saldo.SaldoJahrHaben, 2);

                    // Beschriftung nachsehen
                    var bb = string.Empty;
                    // Names are looked up by the converted main account. An account without an
                    // entry in Dict_Beschriftungen gets an empty name.
                    if (Dict_Beschriftungen.ContainsKey(Saldo.KONTO))
                        bb = Dict_Beschriftungen[Saldo.KONTO];
                    Saldo.BEZEICHNUNG = bb;
                    // Balances are grouped by the converted account number, not the old one as in
                    // Konten. The comparison uses the same debtor and creditor bounds.
                    if (Convert.ToInt64(Saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        Saldo.TypKonto = "S";
                        // Unlike Konten, the test here uses the converted number, so no multiplier
                        // is applied.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldo);
                    }
                    else if (Convert.ToInt64(Saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(Saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        Saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldo);
                    }
                    else
                    {
                        Saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldo);
                    }
                }

                catch (Exception exc)
                {
                    // OK skips the row. Any other answer stops the import and also skips the
                    // sorting after the loop.
                    if (Saldo.ErrorResult(exc, DatensatzNr).ToString() == "OK") { continue; } else { return; }
                }
            }

            ImportListe.Clear();

            // Each balance list is sorted numerically by account. A KONTO that is not numeric
            // would throw here, outside the row handler.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// This builds the inventory master, the yearly development and the carry-forward movement
        /// for each asset row. It joins the asset list with the asset mirror by the full inventory
        /// number in column 0.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Walks the asset list from index 1 to Count-2, so the header row and the last line
            // are never read as assets. With 3 lines (header, one asset, trailer) only index 1 is
            // processed. With 2 lines or fewer nothing is processed. All five asset passes share
            // this range, so they cover the same rows.
            for (int DatensatzNr = 1, loopTo = listeOriginalAnlagenInventarStamm.Count - 2; DatensatzNr <= loopTo; DatensatzNr++)
            {
                // Fresh objects for each asset. Every pass builds its own, so nothing carries over
                // from one pass to the next.
                var Inventarstamm = new Wirtschaftsgut();
                var Inventarentwicklung = new Inventarentwicklung();
                var InventarenBewegung = new InventarBewegung();
                string[] StringTextFieldReader = null;
                try
                {
                    // Initial runtime errors are avoided in Try-Catch-Clause
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        // The first parse honours quoted fields, so a tab inside quotes stays part
                        // of the field.
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = true;
                            // An empty line yields no fields, and indexing them below fails into
                            // the row dialog.
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                catch (Exception)
                {
                    // If quote parsing fails, for example on an unbalanced quote, the line is
                    // parsed again with quotes treated as ordinary text. An error in this second
                    // parse is not caught here and leaves the method.
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = false;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                try
                {
                    Inventarstamm.Buchungskreis = 0;

                    long SpliterFibuKontoTemp = 0;
                    // Column 0 holds "<account>-<number>". The part before the dash is the old
                    // account. The part after it, appended to that account, forms WgId. Example:
                    // "420-7" gives account 420 and WgId "4207". A value without a dash makes
                    // SpliterFibuKonto[1] throw, and the row goes to the error dialog.
                    var SpliterFibuKonto = StringTextFieldReader[0].Replace("\"", "").Split('-');
                    // Nummernkreis ändern ========================
                    SpliterFibuKontoTemp = Convert.ToInt64(SpliterFibuKonto[0].Replace("\"", ""));
                    // The chart converter decides the asset's G/L account. Its result must be a
                    // whole number to fit FibuKonto.
                    Inventarstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(SpliterFibuKontoTemp), faktoren.KrWechselAktiv)); // Umstellung entsprechend Faktoren
                    // FibuKonto is a long, so its string never holds a dot and this split always
                    // returns one part. Any sub-account suffix from the converter has already been
                    // lost, or has made the Convert.ToInt64 above throw.
                    var KontoTrenner = Inventarstamm.FibuKonto.ToString().Split('.');
                    if (KontoTrenner.Length > 1)
                    {
                        Inventarstamm.FibuKonto = Convert.ToInt64(KontoTrenner[0]);
                    }

                    Inventarstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Inventarstamm.FibuKonto), faktoren);

                    Inventarstamm.WgId = SpliterFibuKontoTemp + SpliterFibuKonto[1].Replace("\"", "");
                    Inventarstamm.Inventarnummer = Inventarstamm.WgId;
                    // Semicolons in the description become spaces, not empty strings as in the
                    // booking text.
                    Inventarstamm.InventarBezeichnung = StringTextFieldReader[1].Replace("\"", "").Replace(";", " ");
                    // Column 3 holds the depreciation code that the switch below maps to the
                    // target code and text.
                    Inventarstamm.Afa_Art = StringTextFieldReader[3].Replace("\"", "");
                    // The switch compares the export's depreciation code with VB string
                    // comparison, using binary, case-sensitive matching. "LIN" would not match
                    // "lin". An unknown code keeps the raw export text in Afa_Art, and Afa_ArtText
                    // stays unset.
                    switch (true)
                    {
                        case var @case when Operators.CompareString(Inventarstamm.Afa_Art, "", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "keine Afa";
                                break;
                            }

                        case var case1 when Operators.CompareString(Inventarstamm.Afa_Art, "deg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case2 when Operators.CompareString(Inventarstamm.Afa_Art, "d/l", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case3 when Operators.CompareString(Inventarstamm.Afa_Art, "geb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "12";
                                Inventarstamm.Afa_ArtText = "Lin. Geb. Afa 2 %";
                                break;
                            }

                        case var case4 when Operators.CompareString(Inventarstamm.Afa_Art, "gwg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case5 when Operators.CompareString(Inventarstamm.Afa_Art, "hsv", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case6 when Operators.CompareString(Inventarstamm.Afa_Art, "k", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "Keine Afa";
                                break;
                            }

                        case var case7 when Operators.CompareString(Inventarstamm.Afa_Art, "kts", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case8 when Operators.CompareString(Inventarstamm.Afa_Art, "lin", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case9 when Operators.CompareString(Inventarstamm.Afa_Art, "sas", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }

                        case var case10 when Operators.CompareString(Inventarstamm.Afa_Art, "sb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case11 when Operators.CompareString(Inventarstamm.Afa_Art, "spo", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }
                    }

                    // Column 2 is the acquisition date, kept as text. Depreciation starts on the
                    // same date.
                    Inventarstamm.AKHKDatum = StringTextFieldReader[2].Replace("\"", "");
                    Inventarstamm.Afa_BeginnDatum = Inventarstamm.AKHKDatum;
                    // The export gives the useful life in years, and the target expects months.
                    // For example, 5 becomes 60.
                    Inventarstamm.NutzungsdauerMonate = Convert.ToInt32(StringTextFieldReader[4].Replace("\"", "")) * 12;
                    // Column 6 is the acquisition cost at year end, column 7 the accumulated
                    // depreciation up to the prior year, and column 8 this year's depreciation.
                    Inventarstamm.AKHKEndeWj = Convert.ToDouble(StringTextFieldReader[6].Replace("\"", ""));
                    Inventarstamm.NAfaVj = Convert.ToDouble(StringTextFieldReader[7].Replace("\"", ""));
                    var Nafa = Convert.ToDouble(StringTextFieldReader[8].Replace("\"", ""));

                    // Spiegel-Summen ermitteln
                    var InventarNummer = StringTextFieldReader[0].Replace("\"", "");
                    // The mirror list is read from index 0 to Count-2, so its last line is never
                    // compared. The header row is compared too, but it only matches if its first
                    // cell equals an inventory number. The first match wins and the loop breaks,
                    // so a duplicate inventory number in the mirror is ignored after its first
                    // line.
                    for (int x = 0, loopTo1 = listeOriginalAnlagenSpiegel.Count - 2; x <= loopTo1; x++)
                    {
                        // An exception for one mirror line only shows a message, and the search
                        // goes on with the next line.
                        try
                        {
                            if (InventarNummer == listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                // Mirror columns: 5 is the opening cost, 6 additions, 8 disposals,
                                // 10 write-ups and 9 transfers. Columns 12 and 14 are the tax
                                // value at start and end, and 13 the accumulated depreciation at
                                // year end.
                                Inventarstamm.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(5).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(6).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(8).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(10).Replace("\"", ""));
                                Inventarentwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(9).Replace("\"", ""));
                                // A negative transfer moves to the minus side: -150.00 becomes
                                // UmbuchungMinus 150.00 with UmbuchungPlus 0.
                                if (Inventarentwicklung.Akhk_UmbuchungPlus < 0d)
                                {
                                    Inventarentwicklung.Akhk_UmbuchungMinus = Inventarentwicklung.Akhk_UmbuchungPlus * -1d;
                                    Inventarentwicklung.Akhk_UmbuchungPlus = 0d;
                                }

                                // The book-value transfer comes from the same column 9 and is
                                // split by sign in the same way.
                                Inventarentwicklung.Buchwert_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(9).Replace("\"", ""));
                                if (Inventarentwicklung.Buchwert_UmbuchungPlus < 0d)
                                {
                                    Inventarentwicklung.Buchwert_UmbuchungMinus = Inventarentwicklung.Buchwert_UmbuchungPlus * -1d;
                                    Inventarentwicklung.Buchwert_UmbuchungPlus = 0d;
                                }

                                Inventarstamm.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(12).Replace("\"", ""));
                                Inventarstamm.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(14).Replace("\"", ""));
                                Inventarstamm.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(13).Replace("\"", ""));
                                break;
                            }
                        }
                        catch (Exception excx)
                        {
                            // On error the row is split on ';' instead of tab just to show its
                            // start in the message. A tab-separated row has no ';', so the whole
                            // line is appended after the exception text.
                            MessageBox.Show(excx.Message + listeOriginalAnlagenSpiegel[x].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }

                    // With no opening acquisition cost in the mirror (no match, or a value of 0),
                    // prior-year depreciation is cleared. This way an asset added this year
                    // carries no depreciation brought forward.
                    if (Inventarstamm.AKHKBeginnWj == 0d)
                    {
                        // This runs before the development row is filled, so the cleared value
                        // also becomes Afa_BeginnWj and the carry-forward movement's NAfa.
                        Inventarstamm.NAfaVj = 0d;
                    }

                    // These five settings are the same for every asset and do not come from the
                    // export.
                    Inventarstamm.Restwert = 1d;
                    Inventarstamm.UebDegLin = "1";                                               // mit Übergang deg zu lin
                    Inventarstamm.WirkGlAfaBetrag = "1";                                         // ansonsten wird alles auf Betrag basierend gerechnet ,ABER nicht mehr in der aktuellen Version
                    Inventarstamm.Rundung = "1";                                                 // für Aufrundung Afa - ABER nicht mehr in der aktuellen Version
                    Inventarstamm.UstObjekt = "1";                                               // Umsatzsteuer wird immer an das Objekt zugeordnet egal ob Brutto oder Netto

                    // The development row copies the identity, account, useful life and
                    // acquisition figures from the master built above.
                    Inventarentwicklung.Buchungskreis = 0;
                    Inventarentwicklung.Inventarnummer = Inventarstamm.Inventarnummer;
                    Inventarentwicklung.Bezeichnung = Inventarstamm.InventarBezeichnung;
                    Inventarentwicklung.FibuKonto = Inventarstamm.FibuKonto;
                    Inventarentwicklung.GesNd = Inventarstamm.NutzungsdauerMonate;
                    Inventarentwicklung.Akhk_Datum = Inventarstamm.AKHKDatum;
                    Inventarentwicklung.Akhk_BeginnWj = Inventarstamm.AKHKBeginnWj;
                    Inventarentwicklung.Akhk_EndeWj = Inventarstamm.AKHKEndeWj;
                    // Book-value additions, disposals and write-ups start as the acquisition
                    // figures from the mirror. For a disposal, the book value leaving is
                    // recalculated below.
                    Inventarentwicklung.Buchwert_Zugang = Inventarentwicklung.Akhk_Zugang;
                    Inventarentwicklung.Buchwert_Abgang = Inventarentwicklung.Akhk_Abgang;
                    Inventarentwicklung.Buchwert_Zuschreibung = Inventarentwicklung.Akhk_Zuschreibung; 		// in den Bewegung wird die ABS im Zugang gezogen
                    Inventarentwicklung.Afa_Zugang = Nafa;                                                      // NAfa in Entwicklung als Saldo aus dem Vorjahr
                    Inventarentwicklung.Buchwert_Afa = Nafa;
                    Inventarentwicklung.Buchwert_EndeWj = Inventarstamm.StWertWjEnd;
                    Inventarentwicklung.Buchwert_BeginnWj = Inventarstamm.StWertWjBeg;
                    Inventarentwicklung.Afa_BeginnDatum = Inventarstamm.Afa_BeginnDatum;
                    Inventarentwicklung.Afa_BeginnWj = Inventarstamm.NAfaVj;
                    // The year-end accumulated depreciation comes from mirror column 13 and is 0
                    // when no mirror line matched.
                    Inventarentwicklung.Afa_EndeWj = Inventarstamm.NAfaWjEnd;
                    // This assigns the same value that was set unconditionally above, so the
                    // result does not depend on the branch.
                    if (Inventarentwicklung.Akhk_Zugang > 0d)
                    {
                        Inventarentwicklung.Afa_Zugang = Nafa;                                                // bei Zugang wird die Afa in den Bewegungen errechnet
                    }

                    Inventarentwicklung.Afa_Art = Inventarstamm.Afa_Art;
                    Inventarentwicklung.UstObjekt = "1";
                    if (Inventarentwicklung.Akhk_Abgang != 0d)
                    {
                        // For a disposal, the book value leaving is the opening tax value minus
                        // this year's depreciation. Example: opening 1,000.00 and depreciation
                        // 200.00 give 800.00. Accumulated depreciation leaving is the prior-year
                        // total plus this year's, rounded to cents.
                        Inventarentwicklung.Buchwert_Abgang = Inventarentwicklung.Buchwert_BeginnWj - Nafa;
                        Inventarentwicklung.Afa_Abgang = Math.Round(Inventarentwicklung.Afa_BeginnWj + Inventarentwicklung.Afa_Zugang, 2); // wird in den Bewegungen errechnet
                    }

                    // Master and development rows are added for every asset that gets this far,
                    // whether or not the mirror matched.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(Inventarstamm);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(Inventarentwicklung);

                    // The carry-forward movement is dated at the fiscal-year start and marked
                    // internal with "i".
                    InventarenBewegung.Buchungskreis = 0;
                    InventarenBewegung.WgId = Inventarstamm.WgId;
                    // BewegKey is "1" for every movement built in this file.
                    InventarenBewegung.BewegKey = "1";
                    InventarenBewegung.BewegDatum = faktoren.Wj_Beginn;
                    // Movement types set in this file are "100" Vortrag, "7000" Normal-Afa, "1300"
                    // Zugang plus, "4100" Vollabgang and "8000" Summe.
                    InventarenBewegung.BewegArtNr = "100";
                    // The literal double quotes around the text are part of the stored value.
                    InventarenBewegung.BewegArtText = "\"" + "Vortrag" + "\"";
                    InventarenBewegung.IntNrBeweg = "1";
                    InventarenBewegung.KzIntExt = "i";
                    // The movement carries the opening tax value, the opening cost and the
                    // prior-year depreciation. Without a mirror match the opening cost is 0, and
                    // the movement is not added.
                    InventarenBewegung.StWert = Inventarstamm.StWertWjBeg.ToString();
                    InventarenBewegung.AhkBetrag = Inventarstamm.AKHKBeginnWj.ToString();
                    InventarenBewegung.NAfa = Inventarstamm.NAfaVj;
                    // Only AHK > 0 goes to Bewegung
                    if (Convert.ToDouble(InventarenBewegung.AhkBetrag) != 0d)
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(InventarenBewegung);
                }
                catch (Exception exc)
                {
                    // OK and closing the dialog both move to the next asset. Only Cancel ends this
                    // pass. The later asset passes still run afterwards, because DatenEinlesen
                    // calls them one after another.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Inventarstamm.Inventarnummer + Environment.NewLine + "Bezeichnung: " + Inventarstamm.InventarBezeichnung + Environment.NewLine + "in Zeile: " + DatensatzNr.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + exc.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                return;
                            }

                        default:
                            {
                                continue;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Afa-Bewegungssatz
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Walks the same rows as the master pass and adds one depreciation movement for each
            // row that parses.
            for (int DatensatzNr = 1, loopTo = listeOriginalAnlagenInventarStamm.Count - 2; DatensatzNr <= loopTo; DatensatzNr++)
            {
                var Inventarstamm = new Wirtschaftsgut();
                var Inventarentwicklung = new Inventarentwicklung();
                var InventarenBewegung = new InventarBewegung();
                string[] StringTextFieldReader = null;
                // Parsed as in the master pass, with the same fallback when quote handling fails.
                try
                {
                    // Initial runtime errors are avoided in Try-Catch-Clause
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = true;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                catch (Exception)
                {
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = false;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                try
                {
                    Inventarstamm.Buchungskreis = 0;

                    long SpliterFibuKontoTemp = 0;
                    // WgId and the account are rebuilt exactly as in the master pass, so the
                    // movement refers to the same asset.
                    var SpliterFibuKonto = StringTextFieldReader[0].Replace("\"", "").Split('-');
                    // Nummernkreis ändern ========================
                    SpliterFibuKontoTemp = Convert.ToInt64(SpliterFibuKonto[0].Replace("\"", ""));
                    Inventarstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(SpliterFibuKontoTemp), faktoren.KrWechselAktiv)); // Umstellung entsprechend Faktoren
                    var KontoTrenner = Inventarstamm.FibuKonto.ToString().Split('.');
                    if (KontoTrenner.Length > 1)
                    {
                        Inventarstamm.FibuKonto = Convert.ToInt64(KontoTrenner[0]);
                    }

                    Inventarstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Inventarstamm.FibuKonto), faktoren);

                    Inventarstamm.WgId = SpliterFibuKontoTemp + SpliterFibuKonto[1].Replace("\"", "");
                    Inventarstamm.Inventarnummer = Inventarstamm.WgId;
                    Inventarstamm.InventarBezeichnung = StringTextFieldReader[1].Replace("\"", "").Replace(";", " ");
                    Inventarstamm.Afa_Art = StringTextFieldReader[3].Replace("\"", "");
                    switch (true)
                    {
                        case var @case when Operators.CompareString(Inventarstamm.Afa_Art, "", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "keine Afa";
                                break;
                            }

                        case var case1 when Operators.CompareString(Inventarstamm.Afa_Art, "deg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case2 when Operators.CompareString(Inventarstamm.Afa_Art, "d/l", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case3 when Operators.CompareString(Inventarstamm.Afa_Art, "geb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "12";
                                Inventarstamm.Afa_ArtText = "Lin. Geb. Afa 2 %";
                                break;
                            }

                        case var case4 when Operators.CompareString(Inventarstamm.Afa_Art, "gwg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case5 when Operators.CompareString(Inventarstamm.Afa_Art, "hsv", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case6 when Operators.CompareString(Inventarstamm.Afa_Art, "k", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "Keine Afa";
                                break;
                            }

                        case var case7 when Operators.CompareString(Inventarstamm.Afa_Art, "kts", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case8 when Operators.CompareString(Inventarstamm.Afa_Art, "lin", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case9 when Operators.CompareString(Inventarstamm.Afa_Art, "sas", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }

                        case var case10 when Operators.CompareString(Inventarstamm.Afa_Art, "sb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case11 when Operators.CompareString(Inventarstamm.Afa_Art, "spo", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }
                    }

                    Inventarstamm.AKHKDatum = StringTextFieldReader[2].Replace("\"", "");
                    Inventarstamm.Afa_BeginnDatum = Inventarstamm.AKHKDatum;
                    // The useful life in months feeds BmglRestNd below, and the year-end cost is
                    // read but does not reach the movement.
                    Inventarstamm.NutzungsdauerMonate = Convert.ToInt32(StringTextFieldReader[4].Replace("\"", "")) * 12;
                    Inventarstamm.AKHKEndeWj = Convert.ToDouble(StringTextFieldReader[6].Replace("\"", ""));
                    var Nafa = Convert.ToDouble(StringTextFieldReader[8].Replace("\"", ""));

                    // Spiegel-Summen ermitteln
                    var InventarNr = StringTextFieldReader[0].Replace("\"", "");
                    // Of the mirror values read here, only the opening cost reaches the movement,
                    // as Bmgl.
                    for (int x = 0, loopTo1 = listeOriginalAnlagenSpiegel.Count - 2; x <= loopTo1; x++)
                    {
                        try
                        {
                            if (InventarNr == listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                Inventarstamm.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(5).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(6).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(8).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(10).Replace("\"", ""));
                                Inventarstamm.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(12).Replace("\"", ""));
                                Inventarstamm.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(14).Replace("\"", ""));
                                Inventarstamm.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(13).Replace("\"", ""));
                                break;
                            }
                        }
                        catch (Exception exc)
                        {
                            MessageBox.Show(exc.Message + listeOriginalAnlagenSpiegel[x].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }

                    // Unlike the master pass, prior-year depreciation is not cleared here when
                    // opening cost is 0. This pass only builds the depreciation movement, and its
                    // master and development objects are never added to the lists.
                    Inventarstamm.NAfaVj = Convert.ToDouble(StringTextFieldReader[7].Replace("\"", ""));
                    Inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(StringTextFieldReader[7].Replace("\"", ""));
                    Inventarentwicklung.Afa_Zugang = Nafa;
                    // NAfa is first set to the year-end accumulated figure, then overwritten
                    // further down with this year's depreciation from column 8. Only the later
                    // value reaches the movement.
                    InventarenBewegung.NAfa = Inventarstamm.NAfaWjEnd;
                    // Bmgl is the opening cost from the mirror, or 0 when no line matched.
                    InventarenBewegung.Bmgl = Inventarstamm.AKHKBeginnWj.ToString();
                    // The useful life in months from column 4, for example "60" for 5 years.
                    InventarenBewegung.BmglRestNd = Inventarstamm.NutzungsdauerMonate.ToString();
                    InventarenBewegung.Buchungskreis = 0;
                    InventarenBewegung.WgId = Inventarstamm.WgId;
                    InventarenBewegung.BewegKey = "1";
                    // Every asset row gets a depreciation movement (type 7000) dated at
                    // fiscal-year end, even when the amount is 0. Nothing filters on the amount
                    // here.
                    InventarenBewegung.BewegDatum = faktoren.Wj_Ende;
                    InventarenBewegung.BewegArtNr = "7000";
                    InventarenBewegung.BewegArtText = "\"" + "Normal-Afa" + "\"";
                    InventarenBewegung.IntNrBeweg = "1";
                    InventarenBewegung.KzIntExt = "i";
                    InventarenBewegung.StWert = "";
                    InventarenBewegung.AhkBetrag = "";
                    // This year's depreciation from column 8 of the asset list is the amount the
                    // movement carries.
                    InventarenBewegung.NAfa = Nafa;
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(InventarenBewegung);
                }
                catch (Exception exc)
                {
                    // Same dialog rules as the master pass, under its own title.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Inventarstamm.Inventarnummer + Environment.NewLine + "Bezeichnung: " + Inventarstamm.InventarBezeichnung + Environment.NewLine + "in Zeile: " + DatensatzNr.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + exc.Message, "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                return;
                            }

                        default:
                            {
                                continue;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Zugang INventar
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Walks the same rows and adds an addition movement only for assets whose mirror shows
            // an addition.
            for (int DatensatzNr = 1, loopTo = listeOriginalAnlagenInventarStamm.Count - 2; DatensatzNr <= loopTo; DatensatzNr++)
            {
                var Inventarstamm = new Wirtschaftsgut();
                var Inventarentwicklung = new Inventarentwicklung();
                var InventarenBewegung = new InventarBewegung();
                string[] StringTextFieldReader = null;
                try
                {
                    // Initial runtime errors are avoided in Try-Catch-Clause
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = true;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                catch (Exception)
                {
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = false;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                try
                {
                    Inventarstamm.Buchungskreis = 0;

                    long SpliterFibuKontoTemp = 0;
                    var SpliterFibuKonto = StringTextFieldReader[0].Replace("\"", "").Split('-');
                    // Nummernkreis ändern ========================
                    SpliterFibuKontoTemp = Convert.ToInt64(SpliterFibuKonto[0].Replace("\"", ""));
                    Inventarstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(SpliterFibuKontoTemp), faktoren.KrWechselAktiv)); // Umstellung entsprechend Faktoren
                    var KontoTrenner = Inventarstamm.FibuKonto.ToString().Split('.');
                    if (KontoTrenner.Length > 1)
                    {
                        Inventarstamm.FibuKonto = Convert.ToInt64(KontoTrenner[0]);
                    }

                    Inventarstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Inventarstamm.FibuKonto), faktoren);

                    // The same WgId as in the master pass, so the addition attaches to the asset
                    // built there.
                    Inventarstamm.WgId = SpliterFibuKontoTemp + SpliterFibuKonto[1].Replace("\"", "");
                    Inventarstamm.Inventarnummer = Inventarstamm.WgId;
                    Inventarstamm.InventarBezeichnung = StringTextFieldReader[1].Replace("\"", "").Replace(";", " ");
                    Inventarstamm.Afa_Art = StringTextFieldReader[3].Replace("\"", "");
                    switch (true)
                    {
                        case var @case when Operators.CompareString(Inventarstamm.Afa_Art, "", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "keine Afa";
                                break;
                            }

                        case var case1 when Operators.CompareString(Inventarstamm.Afa_Art, "deg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case2 when Operators.CompareString(Inventarstamm.Afa_Art, "d/l", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case3 when Operators.CompareString(Inventarstamm.Afa_Art, "geb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "12";
                                Inventarstamm.Afa_ArtText = "Lin. Geb. Afa 2 %";
                                break;
                            }

                        case var case4 when Operators.CompareString(Inventarstamm.Afa_Art, "gwg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case5 when Operators.CompareString(Inventarstamm.Afa_Art, "hsv", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case6 when Operators.CompareString(Inventarstamm.Afa_Art, "k", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "Keine Afa";
                                break;
                            }

                        case var case7 when Operators.CompareString(Inventarstamm.Afa_Art, "kts", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case8 when Operators.CompareString(Inventarstamm.Afa_Art, "lin", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case9 when Operators.CompareString(Inventarstamm.Afa_Art, "sas", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }

                        case var case10 when Operators.CompareString(Inventarstamm.Afa_Art, "sb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case11 when Operators.CompareString(Inventarstamm.Afa_Art, "spo", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }
                    }

                    Inventarstamm.AKHKDatum = StringTextFieldReader[2].Replace("\"", "");
                    Inventarstamm.Afa_BeginnDatum = Inventarstamm.AKHKDatum;
                    Inventarstamm.NutzungsdauerMonate = Convert.ToInt32(StringTextFieldReader[4].Replace("\"", "")) * 12;
                    Inventarstamm.AKHKEndeWj = Convert.ToDouble(StringTextFieldReader[6].Replace("\"", ""));
                    var Nafa = Convert.ToDouble(StringTextFieldReader[8].Replace("\"", ""));

                    // Spiegel-Summen ermitteln
                    var InventarNr = StringTextFieldReader[0].Replace("\"", "");
                    // Only the addition column decides whether a movement is built and what it
                    // holds. The other mirror values read here do not reach the movement.
                    for (int x = 0, loopTo1 = listeOriginalAnlagenSpiegel.Count - 2; x <= loopTo1; x++)
                    {
                        try
                        {
                            if (InventarNr == listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                Inventarstamm.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(5).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(6).Replace("\"", ""));
                                Inventarstamm.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(14).Replace("\"", ""));
                                Inventarstamm.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(13).Replace("\"", ""));
                                break;
                            }
                        }
                        catch (Exception exc)
                        {
                            MessageBox.Show(exc.Message + listeOriginalAnlagenSpiegel[x].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }
                    // ohne Zugang nicht aufnehmen
                    if (Inventarentwicklung.Akhk_Zugang == 0d)
                        continue;

                    Inventarentwicklung.Afa_Zugang = Nafa;
                    Inventarstamm.NAfaVj = 0d;
                    // The addition carries the converted account and the asset description as its
                    // booking text.
                    InventarenBewegung.KontoNrNeu = Inventarstamm.FibuKonto;
                    InventarenBewegung.BuchTxt = Inventarstamm.InventarBezeichnung;
                    InventarenBewegung.Buchungskreis = 0;
                    InventarenBewegung.WgId = Inventarstamm.WgId;
                    InventarenBewegung.BewegKey = "1";
                    // An addition is dated on the acquisition date from the asset list, not on a
                    // fiscal-year boundary.
                    InventarenBewegung.BewegDatum = Inventarstamm.AKHKDatum;
                    InventarenBewegung.BewegArtNr = "1300";
                    InventarenBewegung.BewegArtText = "\"" + "Zugang plus" + "\"";
                    InventarenBewegung.IntNrBeweg = "1";
                    // Additions and disposals are marked "e", while the carry-forward,
                    // depreciation and summary movements are marked "i".
                    InventarenBewegung.KzIntExt = "e";
                    InventarenBewegung.StWert = "0";
                    // The amount is the mirror's addition column. The tax value and the
                    // depreciation of the movement are 0.
                    InventarenBewegung.AhkBetrag = Inventarentwicklung.Akhk_Zugang.ToString();
                    InventarenBewegung.NAfa = 0d;
                    // nur wenn ein Zugang vorliegt im Bewegungssatz
                    if (Inventarentwicklung.Akhk_Zugang != 0d)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(InventarenBewegung);
                        // This counter is shared through faktoren. It is incremented once per
                        // addition written, so it always matches the additions in
                        // ListeInventarBewegung from this run.
                        faktoren.Anzahl_Inventar_Zugang += 1L;
                    }
                }
                catch (Exception exc)
                {
                    // Same dialog rules as the other passes, under the addition title.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Inventarstamm.Inventarnummer + Environment.NewLine + "Bezeichnung: " + Inventarstamm.InventarBezeichnung + Environment.NewLine + "in Zeile: " + DatensatzNr.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + exc.Message, "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                return;
                            }

                        default:
                            {
                                continue;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// hier Abgang aktuell 
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, List<string> listeOriginalAnlagenAbgang, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Walks the same rows and adds a disposal movement only for assets whose mirror shows
            // a disposal.
            for (int DatensatzNr = 1, loopTo = listeOriginalAnlagenInventarStamm.Count - 2; DatensatzNr <= loopTo; DatensatzNr++)
            {
                var Inventarstamm = new Wirtschaftsgut();
                var Inventarentwicklung = new Inventarentwicklung();
                var InventarenBewegung = new InventarBewegung();
                string[] StringTextFieldReader = null;
                try
                {
                    // Initial runtime errors are avoided in Try-Catch-Clause
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = true;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                catch (Exception)
                {
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = false;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                try
                {
                    Inventarstamm.Buchungskreis = 0;

                    long SpliterFibuKontoTemp = 0;
                    var SpliterFibuKonto = StringTextFieldReader[0].Replace("\"", "").Split('-');
                    // Nummernkreis ändern ========================
                    SpliterFibuKontoTemp = Convert.ToInt64(SpliterFibuKonto[0].Replace("\"", ""));
                    Inventarstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(SpliterFibuKontoTemp), faktoren.KrWechselAktiv)); // Umstellung entsprechend Faktoren
                    var KontoTrenner = Inventarstamm.FibuKonto.ToString().Split('.');
                    if (KontoTrenner.Length > 1)
                    {
                        Inventarstamm.FibuKonto = Convert.ToInt64(KontoTrenner[0]);
                    }

                    Inventarstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Inventarstamm.FibuKonto), faktoren);

                    // The same WgId as in the master pass, so the disposal attaches to the asset
                    // built there.
                    Inventarstamm.WgId = SpliterFibuKontoTemp + SpliterFibuKonto[1].Replace("\"", "");
                    Inventarstamm.Inventarnummer = Inventarstamm.WgId;
                    Inventarstamm.InventarBezeichnung = StringTextFieldReader[1].Replace("\"", "").Replace(";", " ");
                    Inventarstamm.Afa_Art = StringTextFieldReader[3].Replace("\"", "");
                    switch (true)
                    {
                        case var @case when Operators.CompareString(Inventarstamm.Afa_Art, "", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "keine Afa";
                                break;
                            }

                        case var case1 when Operators.CompareString(Inventarstamm.Afa_Art, "deg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case2 when Operators.CompareString(Inventarstamm.Afa_Art, "d/l", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "2";
                                Inventarstamm.Afa_ArtText = "Degr. m. auto. Ueb.";
                                break;
                            }

                        case var case3 when Operators.CompareString(Inventarstamm.Afa_Art, "geb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "12";
                                Inventarstamm.Afa_ArtText = "Lin. Geb. Afa 2 %";
                                break;
                            }

                        case var case4 when Operators.CompareString(Inventarstamm.Afa_Art, "gwg", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case5 when Operators.CompareString(Inventarstamm.Afa_Art, "hsv", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "4";
                                Inventarstamm.Afa_ArtText = "GWG";
                                break;
                            }

                        case var case6 when Operators.CompareString(Inventarstamm.Afa_Art, "k", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "80";
                                Inventarstamm.Afa_ArtText = "Keine Afa";
                                break;
                            }

                        case var case7 when Operators.CompareString(Inventarstamm.Afa_Art, "kts", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case8 when Operators.CompareString(Inventarstamm.Afa_Art, "lin", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case9 when Operators.CompareString(Inventarstamm.Afa_Art, "sas", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }

                        case var case10 when Operators.CompareString(Inventarstamm.Afa_Art, "sb", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "1";
                                Inventarstamm.Afa_ArtText = "Linear";
                                break;
                            }

                        case var case11 when Operators.CompareString(Inventarstamm.Afa_Art, "spo", false) == 0:
                            {
                                Inventarstamm.Afa_Art = "7";
                                Inventarstamm.Afa_ArtText = "Pool-GWG";
                                break;
                            }
                    }

                    Inventarstamm.AKHKDatum = StringTextFieldReader[2].Replace("\"", "");
                    Inventarstamm.Afa_BeginnDatum = Inventarstamm.AKHKDatum;
                    Inventarstamm.NutzungsdauerMonate = Convert.ToInt32(StringTextFieldReader[4].Replace("\"", "")) * 12;
                    // A disposed asset ends the year with no acquisition cost.
                    Inventarstamm.AKHKEndeWj = 0d;
                    var Nafa = Convert.ToDouble(StringTextFieldReader[8].Replace("\"", ""));

                    // Spiegel-Summen ermitteln
                    var InventarNr = StringTextFieldReader[0].Replace("\"", "");
                    for (int x = 0, loopTo1 = listeOriginalAnlagenSpiegel.Count - 2; x <= loopTo1; x++)
                    {
                        try
                        {
                            // A disposal needs a mirror match, because only the mirror's column 8
                            // can make Akhk_Abgang non-zero.
                            if (InventarNr == listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                Inventarstamm.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(5).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(6).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(8).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(10).Replace("\"", ""));
                                Inventarstamm.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(12).Replace("\"", ""));
                                // The closing tax value is set to 0 instead of being read from
                                // column 14.
                                Inventarstamm.StWertWjEnd = 0d;
                                break;
                            }
                        }
                        catch (Exception exc)
                        {
                            MessageBox.Show(exc.Message + listeOriginalAnlagenSpiegel[x].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }
                    // ohne Abgang nicht aufnehmen
                    if (Inventarentwicklung.Akhk_Abgang == 0d)
                        continue;

                    // Datum im Bewegungssatz aus "ListeAnlagenAbgang" in B5 - aus anderen beiden nicht zu holen
                    for (int x = 1, loopTo2 = listeOriginalAnlagenAbgang.Count - 2; x <= loopTo2; x++)
                    {
                        // The disposal list is searched from index 1 to Count-2, so its header and
                        // last line are skipped. Column 0 must equal the raw inventory number,
                        // column 5 gives the date and column 4 the proceeds.
                        try
                        {
                            if (InventarNr == listeOriginalAnlagenAbgang[x].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                // Without a match, BewegDatum and Erloes stay unset on the
                                // movement. Errors while reading a line are ignored, and the
                                // search goes on.
                                InventarenBewegung.BewegDatum = listeOriginalAnlagenAbgang[x].Split('\t').ElementAt(5).Replace("\"", "");
                                InventarenBewegung.Erloes = listeOriginalAnlagenAbgang[x].Split('\t').ElementAt(4).Replace("\"", "");
                                break;
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }

                    Inventarentwicklung.Afa_Zugang = Nafa;
                    Inventarentwicklung.Buchwert_Zugang = Nafa;
                    Inventarentwicklung.Buchwert_Afa = 0d;
                    // Example: an opening tax value of 1,000.00 and depreciation of 200.00 give
                    // 800.00 leaving.
                    Inventarentwicklung.Buchwert_Abgang = Inventarstamm.StWertWjBeg - Nafa;
                    // Accumulated depreciation at disposal is derived as opening cost minus
                    // opening tax value plus this year's depreciation. Example: cost 5,000,
                    // opening tax value 1,000 and depreciation 200 give 4,200. The movement and
                    // the development row both use this figure.
                    Inventarstamm.NAfaWjEnd = Inventarstamm.AKHKBeginnWj - Inventarstamm.StWertWjBeg + Nafa;
                    InventarenBewegung.NAfa = Inventarstamm.AKHKBeginnWj - Inventarstamm.StWertWjBeg + Nafa;
                    Inventarentwicklung.Afa_Abgang = Inventarstamm.NAfaWjEnd;
                    // The prior-year figure is derived the same way without this year's
                    // depreciation. Cost 5,000 and an opening tax value of 1,000 give 4,000.
                    Inventarstamm.NAfaVj = Inventarstamm.AKHKBeginnWj - Inventarstamm.StWertWjBeg;    // Kontrollwert nicht im Plan
                    InventarenBewegung.KontoNrNeu = Inventarstamm.FibuKonto;
                    InventarenBewegung.BuchTxt = Inventarstamm.InventarBezeichnung;
                    InventarenBewegung.Buchungskreis = 0;
                    InventarenBewegung.WgId = Inventarstamm.WgId;
                    InventarenBewegung.BewegKey = "1";
                    InventarenBewegung.BewegDatum = InventarenBewegung.BewegDatum;
                    InventarenBewegung.BewegArtNr = "4100";
                    InventarenBewegung.BewegArtText = "\"" + "Vollabgang" + "\"";
                    InventarenBewegung.IntNrBeweg = "1";
                    InventarenBewegung.KzIntExt = "e";
                    // The disposal movement carries the residual tax value (opening value minus
                    // this year's depreciation). With an opening value of 1,000 and depreciation
                    // of 200 it carries 800. The acquisition amount leaving is the mirror's
                    // disposal column.
                    InventarenBewegung.StWert = Convert.ToString(Inventarstamm.StWertWjBeg - Nafa); // hier Buchungswert 0
                    // The acquisition amount leaving is the mirror's disposal column, stored as
                    // text.
                    InventarenBewegung.AhkBetrag = Inventarentwicklung.Akhk_Abgang.ToString();
                    // nur wenn ein Abgang vorliegt im Bewegungssatz
                    if (Inventarentwicklung.Akhk_Abgang != 0d)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(InventarenBewegung);
                        // This counter is incremented once per disposal movement written, so the
                        // count matches the disposals emitted in this run.
                        faktoren.Anzahl_Inventar_Abgang += 1L;
                    }
                }
                catch (Exception exc)
                {
                    // Same dialog rules as the other passes, under the disposal title.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Inventarstamm.Inventarnummer + Environment.NewLine + "Bezeichnung: " + Inventarstamm.InventarBezeichnung + Environment.NewLine + "in Zeile: " + DatensatzNr.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + exc.Message, "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                return;
                            }

                        default:
                            {
                                continue;
                            }
                    }
                }
            }
        }
        /// <summary>
        /// This adds one summary movement per asset at fiscal-year end. It uses the acquisition and
        /// depreciation totals from the asset mirror.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Walks the same rows and adds one summary movement for each row that parses.
            for (int DatensatzNr = 1, loopTo = listeOriginalAnlagenInventarStamm.Count - 2; DatensatzNr <= loopTo; DatensatzNr++)
            {
                var Inventarstamm = new Wirtschaftsgut();
                var Inventarentwicklung = new Inventarentwicklung();
                var InventarenBewegung = new InventarBewegung();
                string[] StringTextFieldReader = null;
                try
                {
                    // Initial runtime errors are avoided in Try-Catch-Clause
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = true;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                catch (Exception)
                {
                    using (StringReader sr = new StringReader(listeOriginalAnlagenInventarStamm[DatensatzNr]))
                    {
                        using (TextFieldParser Parser = new TextFieldParser(sr))
                        {
                            Parser.Delimiters = new[] { "\t" };
                            Parser.TextFieldType = FieldType.Delimited;
                            Parser.HasFieldsEnclosedInQuotes = false;
                            StringTextFieldReader = Parser.ReadFields();
                        }
                    }
                }
                try
                {
                    Inventarstamm.Buchungskreis = 0;

                    long SpliterFibuKontoTemp = 0;
                    var SpliterFibuKonto = StringTextFieldReader[0].Replace("\"", "").Split('-');
                    // Nummernkreis ändern ========================
                    SpliterFibuKontoTemp = Convert.ToInt64(SpliterFibuKonto[0].Replace("\"", ""));
                    Inventarstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(SpliterFibuKontoTemp), faktoren.KrWechselAktiv)); // Umstellung entsprechend Faktoren
                    var KontoTrenner = Inventarstamm.FibuKonto.ToString().Split('.');
                    if (KontoTrenner.Length > 1)
                    {
                        Inventarstamm.FibuKonto = Convert.ToInt64(KontoTrenner[0]);
                    }

                    Inventarstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Inventarstamm.FibuKonto), faktoren);

                    // The same WgId as in the master pass, so the summary attaches to the asset
                    // built there.
                    Inventarstamm.WgId = SpliterFibuKontoTemp + SpliterFibuKonto[1].Replace("\"", "");
                    Inventarstamm.Inventarnummer = Inventarstamm.WgId;
                    // Unlike the other passes, no depreciation code is mapped here, and the
                    // summary movement does not carry one.
                    Inventarstamm.InventarBezeichnung = StringTextFieldReader[1].Replace("\"", "").Replace(";", " ");
                    Inventarstamm.AKHKDatum = StringTextFieldReader[2].Replace("\"", "");
                    Inventarstamm.Afa_BeginnDatum = Inventarstamm.AKHKDatum;
                    Inventarstamm.NutzungsdauerMonate = Convert.ToInt32(StringTextFieldReader[4].Replace("\"", "")) * 12;
                    // Column 6, the year-end cost, becomes the summary's acquisition amount.
                    Inventarstamm.AKHKEndeWj = Convert.ToDouble(StringTextFieldReader[6].Replace("\"", ""));
                    var Nafa = Convert.ToDouble(StringTextFieldReader[8].Replace("\"", ""));

                    // Spiegel-Summen ermitteln
                    var InventarNr = StringTextFieldReader[0].Replace("\"", "");
                    for (int x = 0, loopTo1 = listeOriginalAnlagenSpiegel.Count - 2; x <= loopTo1; x++)
                    {
                        try
                        {
                            if (InventarNr == listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                Inventarstamm.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(5).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(6).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(8).Replace("\"", ""));
                                Inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(10).Replace("\"", ""));
                                Inventarstamm.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(12).Replace("\"", ""));
                                Inventarstamm.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(14).Replace("\"", ""));
                                Inventarstamm.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[x].Split('\t').ElementAt(13).Replace("\"", ""));
                                break;
                            }
                        }
                        catch (Exception exc)
                        {
                            MessageBox.Show(exc.Message + listeOriginalAnlagenSpiegel[x].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }

                    Inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(StringTextFieldReader[7].Replace("\"", ""));
                    Inventarentwicklung.Afa_Zugang = Nafa;
                    // BewegArtNr and BewegArtText are set here and assigned to themselves again
                    // further down, so they stay "8000" and "Summe".
                    InventarenBewegung.BewegArtNr = "8000";
                    InventarenBewegung.BewegArtText = "\"" + "Summe" + "\"";
                    // Starts as the opening tax value from the mirror. The two checks below can
                    // replace it with "0".
                    InventarenBewegung.StWert = Inventarstamm.StWertWjBeg.ToString();
                    // The summary tax value is forced to 0 when there is no opening cost, and
                    // again when there was a disposal. The disposal check comes later, so it wins
                    // whenever both apply.
                    if (Inventarstamm.AKHKBeginnWj == 0d)
                    {
                        InventarenBewegung.StWert = "0";
                    }

                    // Example: a year-end cost of 5,000 and accumulated depreciation of 4,200 give
                    // AhkBetrag "5000" and NAfa 4,200. NAfa is 0 when the mirror did not match.
                    InventarenBewegung.AhkBetrag = Inventarstamm.AKHKEndeWj.ToString();
                    InventarenBewegung.NAfa = Inventarstamm.NAfaWjEnd;
                    // Special depreciation and the subsidy field are always empty in the summary.
                    InventarenBewegung.SAfa = 0d;
                    if (Inventarentwicklung.Akhk_Abgang != 0d)
                    {
                        InventarenBewegung.StWert = "0";
                    }

                    InventarenBewegung.FoerderErst = "";
                    InventarenBewegung.Buchungskreis = 0;
                    InventarenBewegung.WgId = Inventarstamm.WgId;
                    // BewegKey stays 1 for the summary. The existing comment notes that a value
                    // above 1 would be taken as the carry-forward date in the following year.
                    InventarenBewegung.BewegKey = "1";                      // > 1 also Folgejahr wird im nächsten Jahr als Vortragsdatum gezogen. Wert liegt in Gesellschaft. Also muss auf 1 gezogen werden
                    // The summary is dated at the fiscal-year end, like the depreciation movement.
                    InventarenBewegung.BewegDatum = faktoren.Wj_Ende;
                    InventarenBewegung.BewegArtNr = InventarenBewegung.BewegArtNr;
                    InventarenBewegung.BewegArtText = InventarenBewegung.BewegArtText;
                    InventarenBewegung.IntNrBeweg = "1";
                    InventarenBewegung.KzIntExt = "i";

                    // The summary movement (type 8000) is added for every asset row, including
                    // disposed assets and assets with no mirror match. This gives one summary line
                    // per asset for the year.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(InventarenBewegung);
                }
                catch (Exception exc)
                {
                    // Same dialog rules as the other passes, under the summary title.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Inventarstamm.Inventarnummer + Environment.NewLine + "Bezeichnung: " + Inventarstamm.InventarBezeichnung + Environment.NewLine + "in Zeile: " + DatensatzNr.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + exc.Message, "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                return;
                            }

                        default:
                            {
                                continue;
                            }
                    }
                }
            }
        }
    }
}
