/*
 * Detects and imports an accounting export made of semicolon-separated text files whose columns
 * are described by index.xml files, and fills the lists of a ThirdPartyProvidersImport. CanConvert
 * recognises the export by five file names. MandantenstammAusWirtschaftsjahr derives the client's
 * names, fiscal-year dates and account lengths from its master file and chart of accounts.
 * DatenEinlesen then finds each source file, has DatenfelderErmitteln map column names to
 * positions, and runs the readers for accounts, debtors, creditors, bookings, balances and fixed
 * assets. The asset passes share DictAnlStamm and DictAnlExist on the instance, so
 * DatenfelderErmitteln and AnlagenbuchhaltungStamm must run before the other asset passes.
 */
using System.IO;
using System.Linq;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Windows.Forms;
    using TelroVo.Toolbox.Common.Ausgabe;
    using TelroVo.Toolbox.Common.Parameter;
    using FileIO = Microsoft.VisualBasic.FileIO;
    using Microsoft.VisualBasic.FileIO;

    internal class MesonicWinline : IThirdPartyProvider
    {
        /// <summary>
        /// Text encoding for every file this class reads: each File.ReadAllLines call and each
        /// Faktoren.PrepareData call receives it. It defaults to Windows code page 1252. Changing
        /// it before DatenEinlesen changes how accented letters in names, addresses and booking
        /// texts are decoded. All readers use this one value; there is no per-file choice, so every
        /// file of one export must share an encoding.
        /// </summary>
        public System.Text.Encoding encoding
        {
            get;
            set;
        }
        = System.Text.Encoding.GetEncoding(1252);

        #region Interface Implementations

        ///Parameter
        private Dictionary<string, int> DictAnlStamm { get; set; }
        /// <summary>
        /// Column positions of the asset-register table, keyed by the column Name texts from the
        /// fixed-asset index.xml. DatenfelderErmitteln replaces it with a new empty dictionary on
        /// every call, together with DictAnlStamm. The inventory passes look up DictAnlStamm by
        /// keys such as "FIBU-Konto" and "Inventarnummer", while the register lines themselves are
        /// read by fixed column positions.
        /// </summary>
        private Dictionary<string, int> DictAnlSpiegel { get; set; }
        /// <summary>
        /// Set of normalised asset numbers taken from column 2 of every asset-register data line;
        /// only the keys are read, and each value is 0. AnlagenbuchhaltungStamm creates it anew,
        /// Anlagenbuchhaltung_Stamm adds to the existing one, and every inventory pass skips rows
        /// whose Inventarnummer is not a key. Example: register number "00042" is stored as "42",
        /// so an inventory row with "42" or "042" passes the check.
        /// </summary>
        private Dictionary<string, int> DictAnlExist { get; set; }

        /// <summary>
        /// The preparation type is fixed to the clearing-account method for this provider.
        /// </summary>
        public string Aufbereitungsart { get { return ("Verrechnungskonto"); } }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// The getter-only properties from here on give the host fixed answers it cannot change:
        /// controlling and tax-key handling are off, and each value is the same on every read.
        /// </summary>
        public bool Controlling_Verwaltung { get { return (false); } }

        public bool Steuerschluessel_Verwaltung { get { return (false); } }

        /// <summary>
        /// The fixed-asset, booking, debtor, general-ledger, creditor and account checkboxes are
        /// reported as enabled and checked. DatenEinlesen itself reads the checkbox state from
        /// faktoren (Chk_Sachkonten, Chk_Debitoren and so on), not from these properties.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return (true); } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return (true); } }

        public bool chk_Buchungen_Enabled { get { return (true); } }

        public bool chk_Buchungen_Checked { get { return (true); } }

        public bool chk_Debitoren_Enabled { get { return (true); } }

        public bool chk_Debitoren_Checked { get { return (true); } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return (true); } }

        public bool chk_Finanzbuchhaltung_Checked { get { return (true); } }

        public bool chk_Kreditoren_Enabled { get { return (true); } }

        public bool chk_Kreditoren_Checked { get { return (true); } }

        /// <summary>
        /// The client checkbox reports checked while disabled; it is the only pair here whose two
        /// values differ.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return (false); } }

        public bool chk_Mandant_Checked { get { return (true); } }

        /// <summary>
        /// Open-item lists and balance lists are reported as neither enabled nor checked. The
        /// balance-list file is still read by DatenEinlesen whenever it exists, because that step
        /// depends on no checkbox.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return (false); } }

        public bool chk_OpListen_Checked { get { return (false); } }

        public bool chk_Sachkonten_Enabled { get { return (true); } }

        public bool chk_Sachkonten_Checked { get { return (true); } }

        public bool chk_SaldenListen_Enabled { get { return (false); } }

        public bool chk_SaldenListen_Checked { get { return (false); } }

        /// <summary>
        /// Documents are not prepared, while free fields and the standard skip-accounts option are
        /// reported as on.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return (false); } }

        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return (true); } }

        /// <summary>
        /// All prefix options are off: the unlock, replace and prepend switches report false, and
        /// both prefix values for debtors and creditors are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return (false); } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return (false); } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return (false); } }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return (false);
            }
        }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return (false); } }

        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return (0);
            }
        }

        public int Praefix_Txt_Kreditoren_Value { get { return (0); } }

        /// <summary>
        /// Object.ToString is not overridden in this class, so the value is the namespace-qualified
        /// type name. The provider name written to Mandantenstamm.Provider and passed to
        /// Error_AnzahlJahre_Result is the part after its last dot, "MesonicWinline".
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                // ToString gives the full type name; callers keep only the part after the last
                // dot.
                return (this.ToString());
            }
        }

        /// <summary>
        /// Recognises the export from a list of file paths by name only. Each name is lower-cased
        /// and tested by substring, and the result is true only when all five names occur somewhere
        /// in the list, in any order and spread over any number of entries. The files are not
        /// opened. Example: a list with mandantenstamm.txt, unternehmensstamm.txt, journal.txt and
        /// index.xml but no saldenliste.txt gives false, and an empty list also gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Vom System vorgegebene Dateinamen
            var infoMandantenstamm = "mandantenstamm.txt";
            var infoUnternehmensstamm = "unternehmensstamm.txt";
            var infoJournal = "journal.txt";
            var infoSaldenliste = "saldenliste.txt";
            var infoIndex = "index.xml";

            // Überprüfung ob die vom System vorgegebenen Dateien existieren
            // Markierungen für das Vorhandensein von entsprechenden Dateien
            // ReSharper disable InconsistentNaming
            bool ExistInfoMandantenstamm = false;
            bool ExistInfoUnternehmensstamm = false;
            bool ExistInfoJournal = false;
            bool ExistInfoSaldenliste = false;
            bool ExistInfoIndex = false;

            // ReSharper restore InconsistentNaming
            // Wenn eine der vorgegebenen Dateien existiert, wird die Markierung auf True gesetzt
            foreach (var item in FremdanbieterInfos)
            {
                // FileInfo is only used to cut off the folder. A path such as "export/Journal.TXT"
                // is tested as "journal.txt", and a folder name that happens to contain one of the
                // names does not count.
                var f = new FileInfo(item);

                // Contains is used rather than equality, so prefixed names such as
                // "xmandantenstamm.txt" also match.
                if (f.Name.ToLower().Contains(infoMandantenstamm))
                {
                    ExistInfoMandantenstamm = true;
                }

                if (f.Name.ToLower().Contains(infoUnternehmensstamm))
                {
                    ExistInfoUnternehmensstamm = true;
                }

                if (f.Name.ToLower().Contains(infoJournal))
                {
                    ExistInfoJournal = true;
                }

                if (f.Name.ToLower().Contains(infoSaldenliste))
                {
                    ExistInfoSaldenliste = true;
                }

                if (f.Name.ToLower().Contains(infoIndex))
                {
                    ExistInfoIndex = true;
                }
            }

            // In der Variablen Erkennung wird das Endergebnis gespeichert
            // Voraussetzung ist, dass alle Markierungen "True" sind
            var erkennung = ExistInfoMandantenstamm & ExistInfoUnternehmensstamm & ExistInfoJournal & ExistInfoSaldenliste & ExistInfoIndex;

            return (erkennung);
        }

        /// <summary>
        /// Names of the providers this class handles; SetControls compares the host's provider name
        /// with each entry of a freshly built list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return (new List<string> { "Mesonic Winline" });
        }

        /// <summary>
        /// Returns true only for a ProviderName equal to an entry of EmbeddedProvider under
        /// ordinal, case-sensitive comparison. A name that differs only in letter case gives false,
        /// and so do null and an empty string.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var allowed = false;
            // The first call's result is not used; the loop calls the method again.
            this.EmbeddedProvider();
            // Only the exact provider names returned by EmbeddedProvider enable the controls.
            foreach (var item in this.EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    allowed = true;
                    break;
                }
            }

            return (allowed);
        }

        /// <summary>
        /// Builds one Mandantenstamm for the folder PathZeitraum and returns it as the only element
        /// of a new list on every path that returns normally. With ErkennungArt "manuell", the
        /// detection result comes from Analyse.FremdanbieterCheckManuell; any other value counts as
        /// recognised. A recognised folder is refused when it holds more than one saldenliste.txt.
        /// Otherwise names and fiscal-year dates come from the first client file, and SKR
        /// parameters and account lengths come from the first chart of accounts. A stored
        /// dtb_mandant2.csv is applied last.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse is only used for the manual check and for the decision after a failed check.
            var analyse = new Analyse();

            // Retour-Liste
            var listeMandantenstamm = new List<Mandantenstamm>();

            // Mandantenstamm
            var mandantenstamm = new Mandantenstamm();

            // Aufruf wenn Erkennung durch Anwender vorgezogen wird
            if (ErkennungArt == "manuell")
            {
                // mandantenstamm is handed to the check, and afterwards only its Result is read to
                // decide how to go on.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                // Automatic mode performs no check at all and marks the folder as recognised, so
                // the folder's contents alone decide what is read below.
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                // A failed manual check returns the client with an empty number only when
                // ErrorResult says "OK". Otherwise processing goes on.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // Erkennung der Kriterien, aber trotzdem ist nicht das passende Verzeichnis für den Import ausgewählt
                    // Auf keinen Fall können hier die Einstellungen für die Nachbearbeitung erfolgen.

                    // Mandantennummer
                    mandantenstamm.Mandantennummer = string.Empty;

                    // Abschnitt Datenfeld
                    // In der Liste von Parametern wird das Datenfeld gepeichert
                    listeMandantenstamm.Add(mandantenstamm);

                    return (listeMandantenstamm);
                }
            }

            // This block runs after automatic detection or after a successful manual check. After
            // a failed manual check whose dialog did not return "OK", Result is still false.
            // Control then skips detection and goes straight to setting Provider and looking for
            // the stored client file, and the client is returned with whatever fields it already
            // had.
            if (mandantenstamm.Result)
            {
                // Für die weitere Aufbereitung wird nur das erste auftretende Verzeichnis eingestellt.
                // Prüfen wie viele saldenliste.txt vorhanden sind
                // ReSharper disable once InconsistentNaming
                var JahreGesamt = Directory.EnumerateFiles(PathZeitraum, "saldenliste.txt".ToLower(), SearchOption.AllDirectories).ToList();
                // EnumerateFiles searches PathZeitraum and all its subfolders. A pattern without
                // wildcards matches that exact name, and on Windows letter case is ignored.
                // Example: two fiscal-year subfolders, each with its own saldenliste.txt, give
                // Count 2, and the client is returned with an empty number and Result false.
                if (JahreGesamt.Count > 1)
                {
                    // Check inwieweit mehrere Wirtschaftsjahre vorhanden sind
                    // Verrechnungsart muss gesetzt werden auf wenn möglich Ablösung
                    var fehlertext = mandantenstamm.Error_AnzahlJahre_Result(JahreGesamt.Count, NameDerKlasse.Split('.').Last()).ToString();
                    JahreGesamt.Clear();

                    // Keine Mehrfaucherkennungen zulassen
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;

                    // Abschnitt Datenfeld
                    // In der Liste von Parametern wird das Datenfeld gepeichert
                    listeMandantenstamm.Add(mandantenstamm);
                    return (listeMandantenstamm);
                }

                #region Mandantenstamm

                // Mandantenstamm-Datei einlesen, Mandantenstammliste generieren
                try
                {
                    var ListeOriginalMandantenStamm = new List<string>();
                    var ListMandant = new List<string>();
                    // The pattern has a leading wildcard, so any name ending in
                    // "mandantenstamm.txt" in any subfolder counts; only the first path returned
                    // is read.
                    ListeOriginalMandantenStamm = Directory.EnumerateFiles(PathZeitraum, "*mandantenstamm.txt".ToLower(), SearchOption.AllDirectories).ToList();

                    // Without a client file, names and dates stay unset, but Result keeps its
                    // value and the chart-of-accounts step below still runs.
                    if (ListeOriginalMandantenStamm.Count > 0)
                    {
                        // Only the folder of this file is used, and it becomes PathOriginalFibu at
                        // the end of this block.
                        var quellePath = new FileInfo(ListeOriginalMandantenStamm[0]);
                        // The header row is skipped, so ListMandant[0] is the first data row. An
                        // empty file throws here, and the outer catch swallows it.
                        ListMandant = File.ReadAllLines(ListeOriginalMandantenStamm[0], this.encoding).Skip(1).ToList();

                        // Bezeichnung
                        FileIO.TextFieldParser parser;
                        string[] fieldsMandanten;
                        // The fields are first parsed with quote handling. If that throws, they
                        // are parsed again with quotes as plain text.
                        try
                        {
                            // Only this first data row describes the client; any further rows in
                            // the file are ignored.
                            var srMandant = new StringReader(ListMandant[0]);
                            parser = new FileIO.TextFieldParser(srMandant);
                            parser.Delimiters = new[] { ";" };
                            parser.TextFieldType = FileIO.FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = true;
                            // TextFieldParser splits on ";" and removes the quotes around quoted
                            // fields. A line it cannot parse, such as one with an unbalanced
                            // quote, makes ReadFields throw a MalformedLineException, which leads
                            // to the second attempt in the catch.
                            fieldsMandanten = parser.ReadFields();
                            parser.Dispose();
                            srMandant.Dispose();
                            srMandant = null;
                        }
                        catch (Exception)
                        {
                            // Second attempt with quotes treated as ordinary characters, so the
                            // fields keep their quotes until the Replace calls below remove them.
                            // If this attempt also throws, the outer catch swallows the error and
                            // the client keeps no names or dates.
                            var srMandant = new StringReader(ListMandant[0]);
                            parser = new FileIO.TextFieldParser(srMandant);
                            parser.Delimiters = new[] { ";" };
                            parser.TextFieldType = FileIO.FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = false;
                            fieldsMandanten = parser.ReadFields();
                            parser.Dispose();
                            srMandant.Dispose();
                            srMandant = null;
                        }

                        // Field 0 and field 1 hold the two name parts, and Kurzbezeichnung joins
                        // them with one space. Example: "Muster" and "GmbH" give "Muster GmbH"; an
                        // empty second part leaves a trailing space.
                        mandantenstamm.Name1 = fieldsMandanten[0].Replace("\"", string.Empty);
                        mandantenstamm.Name2 = fieldsMandanten[1].Replace("\"", string.Empty);
                        mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1 + " " + mandantenstamm.Name2;

                        // Wirtschaftsjahr-Beginn
                        mandantenstamm.WjBeginnTag = "01";
                        // The start day is always "01". Month and year are copied as text from
                        // fields 3 and 4 without padding, so WjBeginn for field 3 "7" reads
                        // "01.7." followed by the year, and for "07" it reads "01.07." followed by
                        // the year.
                        mandantenstamm.WjBeginnMonat = fieldsMandanten[3].Replace("\"", string.Empty);
                        mandantenstamm.WjBeginnJahr = fieldsMandanten[4].Replace("\"", string.Empty);
                        // Jahr takes the start year, so a fiscal year that spans two calendar
                        // years is labelled with the first one.
                        mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                        mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                        // The end month and end year come from fields 5 and 6, again as unpadded
                        // text with quotes removed.
                        mandantenstamm.WjEndeMonat = fieldsMandanten[5].Replace("\"", string.Empty);
                        mandantenstamm.WjEndeJahr = fieldsMandanten[6].Replace("\"", string.Empty);

                        // The end day is the last day of the end month. Example: month 4 gives 30,
                        // and month 2 gives 28 or 29 depending on the year.
                        mandantenstamm.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandantenstamm.WjEndeJahr), Convert.ToInt32(mandantenstamm.WjEndeMonat)).ToString();
                        // WjEnde reuses the raw month text, so field 5 "4" gives "30.4." followed
                        // by the year. A non-numeric or out-of-range month or year makes Convert
                        // or DaysInMonth throw into the outer catch. Result was already true on
                        // entry and stays true, while the end date and the fields after it stay
                        // unset.
                        mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                        mandantenstamm.Result = true;

                        // Field 8 is taken as the tax number. A row with fewer than nine fields
                        // throws, and the outer catch leaves the remaining values unset.
                        mandantenstamm.SteuerNummer = fieldsMandanten[8].Replace("\"", string.Empty);
                        // PathOriginalFibu is the folder that holds the client file, which can be
                        // a subfolder of PathZeitraum rather than PathZeitraum itself.
                        mandantenstamm.PathOriginalFibu = quellePath.DirectoryName;
                    }

                    ListeOriginalMandantenStamm.Clear();
                    ListMandant.Clear();
                }
                catch (Exception)
                {
                }
                #endregion // Mandantenstamm

                #region FindePersonenkontenLaenge

                // Längen der Zahlen ermitteln für Personen- und Sachkonten
                try
                {
                    // Sachkonten-Kontenlänge aus Kontenplan ermitteln
                    var ListeOriginalKontenplan = new List<string>();
                    // The catch at the end of this step swallows any exception here, for example
                    // from a short row or a non-numeric account number. Values set before it stay,
                    // the rest of the step, including the Personen_Laengen check, is skipped, and
                    // Result keeps its state.
                    var ListKonten = new List<string>();
                    var ListDebitoren = new List<Int32>();
                    var ListKreditoren = new List<Int32>();
                    var ListKonten2 = new List<Int32>();
                    ListeOriginalKontenplan = Directory.EnumerateFiles(PathZeitraum, ("*kontenplan.txt".ToLower()), SearchOption.AllDirectories).ToList();
                    // Without a chart of accounts, SkrParameter is not called and both
                    // personal-account lists stay empty. Personen_Laengen is still called with the
                    // empty lists, and its Result check below still applies.
                    if (ListeOriginalKontenplan.Count > 0)
                    {
                        // kontoart and konto are column indexes: column 1 holds the account name
                        // matched by prefix, and column 0 the account number. Column 8 holds the
                        // account type, and every search below requires it to be "s".
                        var kontoart = 1;
                        var konto = 0;

                        // Each of these seven numbers stays an empty string when no matching
                        // general-ledger row exists, and SkrParameter then receives the empty text
                        // in that position.
                        var kontoStamm = string.Empty;
                        var kontoDebi = string.Empty;
                        var kontoKredi = string.Empty;
                        var kontoVerrechnung = string.Empty;
                        var kontoNumEdv = string.Empty;
                        var kontoNumSachkonten = string.Empty;
                        var kontoNumForderungen = string.Empty;
                        // The header row is skipped. ListKonten is also used below for the
                        // personal-account lengths, so the chart of accounts is read only once for
                        // both steps.
                        ListKonten = File.ReadAllLines(ListeOriginalKontenplan[0], this.encoding).Skip(1).ToList();
                        // Each search loop scans the rows from the top and stops at its first
                        // match. Names are lower-cased before the prefix test, so "Bank 1" and
                        // "BANK" both match "bank". A row with fewer than nine columns makes
                        // ElementAt throw, which ends the whole step through the catch.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            // Column 8 must be "s" (a general-ledger account) and column 1 must
                            // start with the given text. The first match wins.
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("bank"))
                            {
                                // The number from column 0 then goes through Int64 and back, so
                                // "0001200" is kept as "1200". A non-numeric number throws here,
                                // and the catch ends the step.
                                kontoStamm = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);

                                // wegen den Nullen
                                kontoStamm = Convert.ToString(Convert.ToInt64(kontoStamm));
                                break;
                            }
                        }

                        // Same search for the first general-ledger row whose name starts with
                        // "forderungen aus l.u.l."; its number becomes kontoDebi and stays empty
                        // when none matches.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("forderungen aus l.u.l."))
                            {
                                kontoDebi = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);
                                kontoDebi = Convert.ToString(Convert.ToInt64(kontoDebi));
                                break;
                            }
                        }

                        // Same search for the first general-ledger row whose name starts with
                        // "geldtransit"; its number becomes kontoVerrechnung, stripped of leading
                        // zeros.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("geldtransit"))
                            {
                                kontoVerrechnung = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);
                                kontoVerrechnung = Convert.ToString(Convert.ToInt64(kontoVerrechnung));
                                break;
                            }
                        }

                        // Same search for the first general-ledger row whose name starts with
                        // "kasse"; its number becomes kontoKredi, stripped of leading zeros.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("kasse"))
                            {
                                kontoKredi = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);
                                kontoKredi = Convert.ToString(Convert.ToInt64(kontoKredi));
                                break;
                            }
                        }

                        // Same search for the first general-ledger row whose name starts with
                        // "edv"; its number becomes kontoNumEdv.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("edv"))
                            {
                                kontoNumEdv = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);
                                kontoNumEdv = Convert.ToString(Convert.ToInt64(kontoNumEdv));
                                break;
                            }
                        }

                        // Same search for the first general-ledger row whose name starts with
                        // "saldenvortrag sachkonten 90000"; its number becomes kontoNumSachkonten.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("saldenvortrag sachkonten 90000"))
                            {
                                kontoNumSachkonten = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);
                                kontoNumSachkonten = Convert.ToString(Convert.ToInt64(kontoNumSachkonten));
                                break;
                            }
                        }

                        // Last search of this kind. Like the others, it stops at the first match,
                        // and its number becomes kontoNumForderungen.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            // The prefix includes the literal asterisk, so only names that start
                            // with "*verb" match.
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" & (ListKonten[ungueltig].Split(';').ElementAt(kontoart).Replace("\"", string.Empty).ToLower()).StartsWith("*verb"))
                            {
                                kontoNumForderungen = ListKonten[ungueltig].Split(';').ElementAt(konto).Replace("\"", string.Empty);
                                kontoNumForderungen = Convert.ToString(Convert.ToInt64(kontoNumForderungen));
                                break;
                            }
                        }

                        // Raten/Besonderheiten im Kontenplan von Mesonic
                        // Forderung 10000, Verbindlichkeit 70000, bei 7,8 und 9 Stelligen können diese nicht angewendet werden.
                        mandantenstamm.SkrParameter(mandantenstamm, kontoStamm, kontoDebi, kontoVerrechnung, kontoKredi, kontoNumEdv, kontoNumSachkonten, kontoNumForderungen);
                        // SkrParameter receives the client itself plus the seven numbers in a
                        // fixed order, so swapping two arguments swaps their meaning without any
                        // error. Art_Laenge_Sachkonten is marked "ermittelt" whether or not any of
                        // the numbers was found.
                        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    // Personenkonten-Kontenlänge aus Personen- und Sachkonten ermitteln
                    if (ListKonten.Count > 0)
                    {
                        // Every row whose type is not "s" counts as a personal account. Type "d"
                        // goes to the debtor list; any other type goes to the creditor list.
                        for (var ungueltig = 0; ungueltig < ListKonten.Count; ungueltig++)
                        {
                            if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() != "s")
                            {
                                // Column 0 holds the account number; quotes are removed before the
                                // length is measured.
                                var kontoFiltern = ListKonten[ungueltig].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                double testDouble;

                                // The round trip through double drops leading zeros before the
                                // length is measured. Example: "010001" counts as 5 digits.
                                if (double.TryParse(kontoFiltern, out testDouble))
                                {
                                    kontoFiltern = testDouble.ToString();
                                }

                                if (ListKonten[ungueltig].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower().Equals("d"))
                                {
                                    // Only lengths are collected, one entry per personal account,
                                    // and ListKonten2 receives every length regardless of type.
                                    // Example: debtor "10001" and creditor "70001" each add 5 to
                                    // their own list, and together they add two 5s to ListKonten2.
                                    ListDebitoren.Add(kontoFiltern.Length);
                                }
                                else
                                {
                                    ListKreditoren.Add(kontoFiltern.Length);
                                }

                                ListKonten2.Add(kontoFiltern.Length);
                            }
                        }
                    }

                    // Personen_Laengen can set Result to false. The client is then returned at
                    // once with an empty number.
                    mandantenstamm.Personen_Laengen(mandantenstamm, ListDebitoren, ListKreditoren, ListKonten2);
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;

                        listeMandantenstamm.Add(mandantenstamm);
                        return listeMandantenstamm;
                    }

                    // If LaengePersonenkonten is empty after Personen_Laengen,
                    // Art_Laenge_Personenkonten keeps its previous value.
                    if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                    {
                        mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    ListKonten2.Clear();
                    ListeOriginalKontenplan.Clear();
                    ListKonten.Clear();
                }
                catch (Exception)
                {
                }

                #endregion // FindePersonenkontenLaenge
            }

            // Provider is set on every path that reaches this point, also after a failed manual
            // check, and holds the class name after the last dot.
            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();

            #region Mandantenstamm DB MultiFile 42734.txt

            var listMandDB = new List<string>();
            // A stored client file found here is applied after the detection, even when detection
            // failed.
            listMandDB = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            // Only the exact file name dtb_mandant2.csv is searched for, in PathZeitraum and all
            // its subfolders. MandantenstammGespeichert receives the client detected so far and
            // every path found.
            if (listMandDB.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listMandDB);
            }

            #endregion // Mandantenstamm
            listeMandantenstamm.Add(mandantenstamm);
            return listeMandantenstamm;
        }

        /// <summary>
        /// Runs the whole import for one client. It assigns the text files under
        /// faktoren.Path_Import to their roles by name and builds the column maps. It then reads
        /// accounts, debtors, creditors, bookings and balances, and finally the fixed assets.
        /// Aufbereitung_Buchungssatz chooses the booking source: 0 reads ledger sheets, 1 derives
        /// bookings from the balance list, and any other value makes no bookings from either.
        /// kontenrahmen_Alt converts old account numbers in every reader.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Inhalt der zu bearbeitenden Dateien sind bereits bekannt. Dadurch entfällt bei älteren Programmversionen die
            // Übergabe-Parameter. In der neuen Programmversion wird die Liste bereits in der Übergabetabelle ermittelt
            // bzw. ist davon auszugehen dass die Übergabeliste mit Originaldaten befüllt ist.
            FileInfo originalFileInfo;
            // Each path stays empty when its file is not found or its checkbox is off, and an
            // empty path skips the matching reader below.
            var originalStammsachkonten = string.Empty;
            var originalStammdebitoren = string.Empty;
            var originalStammkreditoren = string.Empty;
            var originalJournal = string.Empty;
            var originalSaldenliste = string.Empty;
            var originalAnlagenInventarStamm = string.Empty;
            var originalAnlagenEntwicklungStamm = string.Empty;

            // The else-if chain takes the first name match, so "kontenplan.txt" is checked before
            // the others. When a name appears in several folders, the last file found wins.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                // Dateiname in Kleinbuchstaben
                originalFileInfo = new FileInfo(item);
                // Only *.txt files are enumerated, so index.xml files are never assigned here.
                // File names are lower-cased, so "Kontenplan.TXT" is found as well.
                var valueFile = originalFileInfo.Name.ToLower();

                if (valueFile.Contains("kontenplan.txt"))
                {
                    // The chart of accounts is only taken when Chk_Sachkonten is set. The debtor,
                    // creditor and ledger-sheet files below follow their own Chk_ flags in the
                    // same way.
                    if (faktoren.Chk_Sachkonten)
                    {
                        originalStammsachkonten = originalFileInfo.FullName;
                    }
                }
                else if (valueFile.Contains("debitoren.txt"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        originalStammdebitoren = originalFileInfo.FullName;
                    }
                }
                else if (valueFile.Contains("kreditoren.txt"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        originalStammkreditoren = originalFileInfo.FullName;
                    }
                }
                else if (valueFile.Contains("kontoblatt.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        originalJournal = originalFileInfo.FullName;
                    }
                }
                else if (valueFile.Contains("saldenliste.txt"))
                {
                    // The balance list is always taken, regardless of checkboxes, because it also
                    // drives the closing balances and mode 1.
                    originalSaldenliste = originalFileInfo.FullName;
                }
                else if (valueFile.Contains("anlagenstammblatt.txt"))
                {
                    // The asset files are taken regardless of checkboxes here;
                    // Chk_Anlagenbuchhaltung is only tested before they are read.
                    originalAnlagenInventarStamm = originalFileInfo.FullName;
                }
                else if (valueFile.Contains("anlagenspiegel.txt"))
                {
                    originalAnlagenEntwicklungStamm = originalFileInfo.FullName;
                }
            }

            // die Felder in den Dateien Stammsachkonten, Stammdebitoren, Stammkreditoren, Journal und (Saldenliste-EB) werden spaltenweise ermittelt
            // über den index.xml
            this.DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // DatenfelderErmitteln has already run at this point, and each reader below finds its
            // columns through the dictionary it filled. A missing key column, such as "KONTO_NR"
            // for debtors, makes that reader skip every row.
            if (!string.IsNullOrEmpty(originalStammsachkonten))
            {
                this.Stamm_Sachkonten(originalStammsachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(originalStammdebitoren))
            {
                this.Stamm_Debitoren(originalStammdebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(originalStammkreditoren))
            {
                this.Stamm_Kreditoren(originalStammkreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Wird dies im Startformular eingestellt, so wird immer der kleinste Datensatz erkannt
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Kontoblätter (Journal) einlesen
                if (!string.IsNullOrEmpty(originalJournal))
                {
                    // Ledger-sheet bookings are only read when Chk_Buchungen let the file be
                    // assigned above.
                    this.Buchungen_Kontoblatt(originalJournal, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Buchungssätze aus Saldenliste EB ermitteln
                if (!string.IsNullOrEmpty(originalSaldenliste))
                {
                    // Mode 1 uses the balance-list file even when Chk_Buchungen is off, since the
                    // balance-list path is assigned without any checkbox.
                    this.Buchungen_Saldenliste(originalSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // Saldenliste (Detail und Summe) einlesen
            if (!string.IsNullOrEmpty(originalSaldenliste))
            {
                this.Saldenliste(originalSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // A missing balance list is only reported, and the asset import below still runs.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }

            // Nachlese: Anlagenbuchhaltung

            if (faktoren.Chk_Anlagenbuchhaltung && !string.IsNullOrEmpty(originalAnlagenInventarStamm))
            {
                // The lists are passed in full. Each inventory pass skips the first inventory line
                // itself, while the register searches compare every register line, the header
                // included.
                try
                {
                    var listeOriginalAnlagenInventarStamm = new List<string>();
                    listeOriginalAnlagenInventarStamm = File.ReadAllLines(originalAnlagenInventarStamm, this.encoding).ToList();
                    var listeOriginalAnlagenSpiegel = new List<string>();
                    // If no asset-register file was found, the path is empty. ReadAllLines then
                    // throws, and the message below is shown instead of an import.
                    listeOriginalAnlagenSpiegel = File.ReadAllLines(originalAnlagenEntwicklungStamm, this.encoding).ToList();
                    // AnlagenbuchhaltungStamm must run first because it fills DictAnlExist. The
                    // four calls after it use DictAnlExist to skip inventory rows that have no
                    // asset-register line.
                    this.AnlagenbuchhaltungStamm(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    // AnlagenbuchhaltungZugang adds a movement "1300" for each asset whose
                    // register line shows a cost addition, and counts it in
                    // Anzahl_Inventar_Zugang.
                    this.AnlagenbuchhaltungZugang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    // AnlagenbuchhaltungAbgang adds a movement "4100" for each asset whose
                    // register line shows a cost disposal and whose Abgangsdatum, when that column
                    // exists, is filled and parses, and counts it.
                    this.AnlagenbuchhaltungAbgang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    // Anlagenbuchhaltung_Bewegung adds one depreciation movement "7000" per
                    // matched asset and only adds master records that are still missing.
                    this.Anlagenbuchhaltung_Bewegung(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    // AnlagenbuchhaltungBewegungSumme adds one total movement "8000" per matched
                    // asset, dated at fiscal-year end.
                    this.AnlagenbuchhaltungBewegungSumme(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                    listeOriginalAnlagenInventarStamm.Clear();
                    listeOriginalAnlagenSpiegel.Clear();
                }
                catch (Exception exception)
                {
                    // Any exception that escapes the passes, such as a missing register file or a
                    // short register line in AnlagenbuchhaltungStamm, ends the asset import with
                    // this message. Records already added to the lists stay.
                    MessageBox.Show(exception.Message, "Hinweis Import Anlagevermögen", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
        }

        #endregion Interface Implementations

        #region Data Import

        /// <summary>
        /// Builds the maps from column name to position from the index.xml files under Path_Import.
        /// All five ledger dictionaries and both asset dictionaries are replaced with empty ones
        /// first, so a run without any index.xml leaves every reader without columns. A file whose
        /// folder name contains "anbu" is treated as the fixed-asset index; any other index is
        /// searched for the ledger tables. Positions count the VariableLength child elements that
        /// have a Name element, in document order.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            this.DictAnlSpiegel = new Dictionary<string, int>();
            this.DictAnlStamm = new Dictionary<string, int>();
            var listeIndexXml = new List<string>();
            // The leading wildcard also accepts names that merely end in "index.xml", and all
            // subfolders of Path_Import are searched.
            listeIndexXml = Directory.EnumerateFiles(faktoren.Path_Import, "*index.xml".ToLower(), SearchOption.AllDirectories).ToList();
            if (listeIndexXml.Count > 0)
            {
                // One index.xml for the fixed-asset folder and one for the ledger are expected.
                // With more than two, no column dictionary is filled.
                if (listeIndexXml.Count <= 2)
                {
                    foreach (var item in listeIndexXml)
                    {
                        var indexXml = item;
                        var verzeichnisInfo = new DirectoryInfo(indexXml);

                        // The file path's Parent is its folder. A folder name containing "anbu"
                        // marks the fixed-asset index, which only fills DictAnlSpiegel and
                        // DictAnlStamm.
                        if (verzeichnisInfo.Parent.Name.ToLower().Contains("anbu"))
                        {
                            var directoryInfo2 = new DirectoryInfo(indexXml);
                            var unterverzeichnis = directoryInfo2.Parent;

                            var xdoc = new System.Xml.XmlDocument();
                            try
                            {
                                // Path.Combine with a single element returns that path unchanged.
                                // Load throws for a missing or malformed file, and the catch below
                                // reports it and moves on to the next index file.
                                xdoc.Load(Path.Combine(new[] { indexXml }));

                                // The XPath finds Table elements below Media at any depth. Each
                                // table's URL names its text file and is matched by lower-cased
                                // substring, so a URL with a folder prefix still matches.
                                foreach (System.Xml.XmlNode nodeMedia in xdoc.DocumentElement.SelectNodes(@"//Media//Table"))
                                {
                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("anlagenspiegel.txt"))
                                    {
                                        // A table without a VariableLength element gives null
                                        // here, so the foreach below throws, and the catch goes on
                                        // with the next table.
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentlicher Knoten
                                        try
                                        {
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    // A column without a Name is skipped without
                                                    // counting, so the indexes after it shift down by
                                                    // one.
                                                    continue;
                                                }

                                                // A duplicate column name keeps its first position,
                                                // but i still counts up, so later columns keep their
                                                // real index.
                                                if (!this.DictAnlSpiegel.ContainsKey(datenfeld.Feld))
                                                {
                                                    this.DictAnlSpiegel.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                    }

                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("anlagenstammblatt.txt"))
                                    {
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentliche Suche
                                        try
                                        {
                                            // Same counting as for the register, filling
                                            // DictAnlStamm. The inventory passes look up
                                            // "FIBU-Konto", "Inventarnummer", "Bezeichnung1",
                                            // "Bezeichnung2", "AfA-Art", "Kennzeichen",
                                            // "Anschaffungsdatum", "Inbetriebnahmedatum",
                                            // "Nutzungsdauer", "Anschaffungswert" and
                                            // "Abgangsdatum" in it.
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }

                                                if (!this.DictAnlStamm.ContainsKey(datenfeld.Feld))
                                                {
                                                    this.DictAnlStamm.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }
                            }
                            catch (Exception exc)
                            {
                                MessageBox.Show(exc.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                continue;
                            }

                            // After the asset index is handled, the loop moves to the next file,
                            // so one index file never fills both the asset and the ledger
                            // dictionaries.
                            continue;
                        }

                        // After the file exists, the ledger tables are matched by URL. One index
                        // can fill several dictionaries.
                        if (File.Exists(indexXml))
                        {
                            var xdoc = new System.Xml.XmlDocument();
                            try
                            {
                                xdoc.Load(Path.Combine(new[] { indexXml }));

                                foreach (System.Xml.XmlNode nodeMedia in xdoc.DocumentElement.SelectNodes(@"//Media//Table"))
                                {
                                    // Each ledger table fills the dictionary of its reader:
                                    // kontenplan.txt fills Dict_Sachkonten, debitoren.txt fills
                                    // Dict_Debitoren, kreditoren.txt fills Dict_Kreditoren,
                                    // kontoblatt.txt fills Dict_Buchungen and saldenliste.txt
                                    // fills Dict_Saldenliste.
                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("kontenplan.txt"))
                                    {
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentliche Suche
                                        try
                                        {
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }

                                                // Stamm_Sachkonten looks up "KONTO_ART", "KONTO_NR"
                                                // and "KONTO_BEZ", so the Name texts in index.xml
                                                // must match these keys exactly, including letter
                                                // case.
                                                if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                    }

                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("debitoren.txt"))
                                    {
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentliche Suche
                                        try
                                        {
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }

                                                // Stamm_Debitoren looks up "KONTO_NR", "KONTO_BEZ",
                                                // "KONTO_ZUS", "STRASSE", "PLZ", "ORT", "LAND" and
                                                // "USTID_STAMM". A missing optional column just
                                                // leaves that field unset on every debtor.
                                                if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                    }

                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("kreditoren.txt"))
                                    {
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentliche Suche
                                        try
                                        {
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }

                                                // Stamm_Kreditoren looks up the same keys as the
                                                // debtor reader, but in its own dictionary, so the
                                                // two files may order their columns differently.
                                                if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                    }

                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("kontoblatt.txt"))
                                    {
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentliche Suche
                                        try
                                        {
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }

                                                // Buchungen_Kontoblatt looks up "Kontonummer",
                                                // "Periode", "Belegdatum", "Gegenkonto",
                                                // "Sollbetrag", "Habenbetrag", "Belegnummer" and
                                                // "Buchungstext".
                                                if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                    }

                                    if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? string.Empty).ToLower().Contains("saldenliste.txt"))
                                    {
                                        var nodeColumn = nodeMedia.SelectSingleNode("VariableLength");

                                        // eigentliche Suche
                                        try
                                        {
                                            var i = 0;
                                            foreach (System.Xml.XmlNode child in nodeColumn.ChildNodes)
                                            {
                                                var datenfeld = new Datenfeld();

                                                try
                                                {
                                                    datenfeld.Feld = child.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }

                                                // Both balance-list readers look up "Konto",
                                                // "EB-Wert_Soll", "EB-Wert_Haben", "Summe_WJ_Soll"
                                                // and "Summe_WJ_Haben"; Saldenliste also reads
                                                // "Name".
                                                if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, i);
                                                }

                                                i++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }
                            }
                            catch (Exception exc)
                            {
                                // A load error is reported per file and the loop goes on, so one
                                // broken index leaves only the dictionaries it would have filled
                                // empty.
                                MessageBox.Show(exc.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                continue;
                            }

                            continue;
                        }

                        // This is only reached when the path no longer exists on disk.
                        MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    // With more than two index files, none of them is read, so every reader later
                    // finds none of its key columns and adds nothing.
                    MessageBox.Show("Es sind zu viele index.xml vorhanden. Prüfen  Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                listeIndexXml.Clear();
            }
        }

        /// <summary>
        /// Reads the chart-of-accounts file into ListeStammSachkonten and ListeStammUnterkonten.
        /// Each data row of type "s" has its number converted through kontenrahmenAlt, and a
        /// converted number with a dot is split into account and sub-account. The lists are
        /// appended to, not replaced. Afterwards the account list is reduced with Distinct, which
        /// relies on the Equals of Sachkonto, and both lists are sorted numerically.
        /// </summary>
        private void Stamm_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Prepare
            var inTable = Faktoren.PrepareData(path, new[] { ";" }, this.encoding);

            // Lesen Inhalt
            var einleseSatz = 0;
            // Rows from PrepareData are indexed by the column positions in Dict_Sachkonten; the
            // first row is treated as the header and skipped.
            foreach (var col in inTable.Skip(1))
            {
                // einleseSatz counts data rows from 1 and is passed to ErrorResult, so the faulty
                // row can be named.
                einleseSatz++;
                var sachkonto = new Sachkonto();
                var unterkonto = new Unterkonto();

                try
                {
                    // Every account gets the fiscal-year start as its date and the new client
                    // number from faktoren.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Testen des Feldinhaltes "s" bedeutet Sachkonto
                    int indexField;
                    // Only rows of account type "s" become general-ledger accounts. Rows without a
                    // KONTO_ART column are all skipped.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_ART", out indexField) && col[indexField].Replace("\"", string.Empty).ToLower().Equals("s"))
                    {
                        // Stammnummer Sachkonto
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_NR", out indexField))
                        {
                            sachkonto.AltKonto = col[indexField].Replace("\"", string.Empty);
                            double testDouble;
                            // The double round trip removes leading zeros. Example: "0480" becomes
                            // "480".
                            if (double.TryParse(sachkonto.AltKonto, out testDouble))
                            {
                                sachkonto.AltKonto = testDouble.ToString();
                            }

                            // Konverter_Konto_Sachkonten maps the old number into the new chart,
                            // taking KrWechselAktiv into account. The result is tested for being
                            // numeric next and split on a dot further below.
                            sachkonto.KONTO = kontenrahmenAlt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            double sachkontoDouble;
                            if (double.TryParse(sachkonto.KONTO, out sachkontoDouble))
                            {
                                // Vorbelegung für den KontoWechsel. Kann eine alphanummerische Konto nicht zugeordnet werden, wird das Konto nicht konvertiert
                            }
                            else
                            {
                                // A non-numeric account number after conversion is listed as
                                // rejected only when no chart-of-accounts change is active. In
                                // both cases the row is skipped.
                                if (!faktoren.KrWechselAktiv)
                                {
                                    sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                    continue;
                                }

                                continue;
                            }
                        }
                        else
                        {
                            // Without a KONTO_NR column, every row of type "s" is skipped.
                            continue;
                        }

                        // Bezeichnung Sachkonto
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_BEZ", out indexField))
                        {
                            // KURZBEZ and BEZEICHNUNG both receive the full KONTO_BEZ text; a
                            // missing column leaves both unset.
                            sachkonto.KURZBEZ = col[indexField].Replace("\"", string.Empty);
                            sachkonto.BEZEICHNUNG = col[indexField].Replace("\"", string.Empty);
                        }

                        string[] kontoSachkontoZiffern;
                        // A dot in the converted number marks a sub-account. The part before the
                        // dot stays the account; the part after becomes an Unterkonto, and the
                        // account's own text is cleared.
                        kontoSachkontoZiffern = sachkonto.KONTO.Split('.');

                        // Wenn der Konvertierer ein Unterkonto erkennt und aufbereiten muss
                        if (kontoSachkontoZiffern.Length > 1)
                        {
                            sachkonto.KONTO = kontoSachkontoZiffern[0];
                            // UnterkontoSachkontoErmitteln receives the new client number as
                            // Int64, the fiscal-year start, the part after the dot, the account
                            // name and the main account. Example: converted "1200.5" gives account
                            // "1200" and sub-account "5".
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoSachkontoZiffern[1], sachkonto.BEZEICHNUNG, kontoSachkontoZiffern[0]);
                            sachkonto.KURZBEZ = string.Empty;
                            sachkonto.BEZEICHNUNG = string.Empty;
                        }

                        double testDouble2;
                        // Only a numeric account is passed on for number extension with faktoren;
                        // the split above has already removed any sub-account part.
                        if (double.TryParse(sachkonto.KONTO, out testDouble2))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                        // wenn unterkonto befüllt wurde
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                }
                catch (Exception err)
                {
                    // ErrorResult decides per faulty row: "OK" continues with the next row,
                    // anything else stops the whole import of this file.
                    if (sachkonto.ErrorResult(err, einleseSatz).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Clear
            inTable.Clear();

            // Sortierung und doppelte entfernen
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            // Sorting is numeric, so "900" comes before "1200".
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // Both sorts convert with Int64, so every stored KONTO and UKTO_KONTONR must be
            // numeric. Sub-accounts are ordered by main account first, then by sub-account number;
            // for example 1200/3 comes before 1200/10, which comes before 1300/1.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Reads the debtor file into ListeStammDebitoren. Every data row with a KONTO_NR column is
        /// treated as a debtor; there is no type filter. The number is converted with
        /// Konverter_Konto_Personenkonten, optionally multiplied, and must fall inside
        /// Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Debitoren. Name, address and tax-id columns are
        /// copied when present, and the list is sorted numerically at the end.
        /// </summary>
        private void Stamm_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Prepare
            var inTable = Faktoren.PrepareData(path, new[] { ";" }, this.encoding);

            // Lesen Inhalt
            var einleseSatz = 0;
            // Each data row becomes at most one debtor. Rows are not filtered by a type column,
            // unlike in the general-ledger reader.
            foreach (var col in inTable.Skip(1))
            {
                einleseSatz++;
                var debitorenstamm = new Personenkonto();

                try
                {
                    debitorenstamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    debitorenstamm.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int indexField;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_NR", out indexField))
                    {
                        debitorenstamm.AltKonto = col[indexField].Replace("\"", string.Empty);
                        double test;
                        if (double.TryParse(debitorenstamm.AltKonto, out test))
                        {
                            debitorenstamm.AltKonto = test.ToString();
                        }

                        // Personal accounts use their own converter,
                        // Konverter_Konto_Personenkonten, which also takes KrWechselAktiv into
                        // account.
                        debitorenstamm.KONTO = kontenrahmenAlt.Konverter_Konto_Personenkonten(debitorenstamm.AltKonto, faktoren.KrWechselAktiv);
                        double personenkontoDouble;
                        if (!double.TryParse(debitorenstamm.KONTO, out personenkontoDouble))
                        {
                            // Vorbelegung für den KontoWechsel. Kann eine alphanummerische Konto nicht zugeordnet werden, wird das Konto nicht konvertiert
                            if (!faktoren.KrWechselAktiv)
                            {
                                debitorenstamm.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(debitorenstamm);
                                continue;
                            }

                            continue;
                        }

                        // Multiplikator feststellen von Eigenschaften
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // The multiplier widens personal account numbers. Example: 12345 * 10
                            // = 123450.
                            debitorenstamm.KONTO = Convert.ToString(Convert.ToInt64(debitorenstamm.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // After widening, the number must lie inside the new debtor range. Outside
                        // it, the user either skips the row into the notice list or cancels the
                        // file.
                        if (Convert.ToInt64(debitorenstamm.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(debitorenstamm.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // Error_Multiplizieren is shown for "Debitoren". OK keeps the row in
                            // the notice list and goes on; any other answer returns at once, so
                            // the later rows and the final sort are skipped. Example: with a range
                            // of 10000 to 69999, 12345 passes, but 123450 after a multiplier of 10
                            // does not.
                            if (debitorenstamm.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(debitorenstamm);
                                continue;
                            }

                            return;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_BEZ", out indexField))
                    {
                        // KONTO_BEZ fills both the full and the short name; KONTO_ZUS, when
                        // present, becomes the second name line.
                        debitorenstamm.BEZEICHNUNG = col[indexField].Replace("\"", string.Empty);
                        debitorenstamm.KURZBEZ = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_ZUS", out indexField))
                    {
                        debitorenstamm.BEZEICHNUNG2 = col[indexField].Replace("\"", string.Empty);
                    }

                    // Adressfelder
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STRASSE", out indexField))
                    {
                        // Address columns are copied with quotes removed. Each one is optional and
                        // stays unset when the index has no such column.
                        debitorenstamm.STRASSE = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out indexField))
                    {
                        debitorenstamm.PLZ = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ORT", out indexField))
                    {
                        debitorenstamm.ORT = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LAND", out indexField))
                    {
                        // "DE" is shortened to "D" for LAND. LandIsoCode keeps the raw value, and
                        // only when that value is exactly two characters.
                        debitorenstamm.LAND = col[indexField].Replace("\"", string.Empty).Replace("DE", "D");
                        if (col[indexField].Replace("\"", string.Empty).Length == 2)
                        {
                            debitorenstamm.LandIsoCode = col[indexField].Replace("\"", string.Empty);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USTID_STAMM", out indexField))
                    {
                        // USTID_STAMM is copied as text without any format check.
                        debitorenstamm.USTID = col[indexField].Replace("\"", string.Empty);
                    }

                    // The debtor is only added here, after all fields, so a row that throws on any
                    // field is not added.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(debitorenstamm);
                }
                catch (Exception err)
                {
                    if (debitorenstamm.ErrorResult(err, einleseSatz).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Clear
            inTable.Clear();

            // Sortierung
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Same steps as Stamm_Debitoren for the creditor file, collected in ListeStammKreditoren
        /// and checked against Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren. Rejected and
        /// out-of-range creditors go into the same Liste_Hinweis_Konten_Personenkonten as the
        /// debtors, so that notice list mixes both kinds.
        /// </summary>
        private void Stamm_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Prepare
            var inTable = Faktoren.PrepareData(path, new[] { ";" }, this.encoding);

            // Lesen Inhalt
            var einleseSatz = 0;
            foreach (var col in inTable.Skip(1))
            {
                einleseSatz++;
                var kreditorenstamm = new Personenkonto();

                try
                {
                    kreditorenstamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    kreditorenstamm.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int indexField;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_NR", out indexField))
                    {
                        // The number handling matches the debtor reader: leading zeros are dropped
                        // by the double round trip, and then the personal-account converter runs.
                        kreditorenstamm.AltKonto = col[indexField].Replace("\"", string.Empty);
                        double test;
                        if (double.TryParse(kreditorenstamm.AltKonto, out test))
                        {
                            kreditorenstamm.AltKonto = test.ToString();
                        }

                        kreditorenstamm.KONTO = kontenrahmenAlt.Konverter_Konto_Personenkonten(kreditorenstamm.AltKonto, faktoren.KrWechselAktiv);
                        double personenkontoDouble;
                        if (!double.TryParse(kreditorenstamm.KONTO, out personenkontoDouble))
                        {
                            // Vorbelegung für den KontoWechsel. Kann eine alphanummerische Konto nicht zugeordnet werden, wird das Konto nicht konvertiert
                            if (!faktoren.KrWechselAktiv)
                            {
                                kreditorenstamm.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditorenstamm);
                                continue;
                            }

                            continue;
                        }

                        // Multiplikator feststellen von Eigenschaften
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Example: multiplier 10 turns 70001 into 700010 before the creditor
                            // range check.
                            kreditorenstamm.KONTO = Convert.ToString(Convert.ToInt64(kreditorenstamm.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        if (Convert.ToInt64(kreditorenstamm.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(kreditorenstamm.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            // The dialog is shown for "Kreditoren". OK lists the creditor and
                            // continues; any other answer returns at once, so the sort is skipped.
                            if (kreditorenstamm.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditorenstamm);
                                continue;
                            }

                            return;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_BEZ", out indexField))
                    {
                        kreditorenstamm.BEZEICHNUNG = col[indexField].Replace("\"", string.Empty);
                        kreditorenstamm.KURZBEZ = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_ZUS", out indexField))
                    {
                        kreditorenstamm.BEZEICHNUNG2 = col[indexField].Replace("\"", string.Empty);
                    }

                    // Adressfelder
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STRASSE", out indexField))
                    {
                        kreditorenstamm.STRASSE = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out indexField))
                    {
                        kreditorenstamm.PLZ = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ORT", out indexField))
                    {
                        kreditorenstamm.ORT = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LAND", out indexField))
                    {
                        // Example: "DE" gives LAND "D" and LandIsoCode "DE"; "AT" stays "AT" in
                        // both; a three-letter value sets LAND only.
                        kreditorenstamm.LAND = col[indexField].Replace("\"", string.Empty).Replace("DE", "D");
                        if (col[indexField].Replace("\"", string.Empty).Length == 2)
                        {
                            kreditorenstamm.LandIsoCode = col[indexField].Replace("\"", string.Empty);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("USTID_STAMM", out indexField))
                    {
                        kreditorenstamm.USTID = col[indexField].Replace("\"", string.Empty);
                    }

                    // As with debtors, a row is only added after all its fields were read without
                    // an exception.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(kreditorenstamm);
                }
                catch (Exception err)
                {
                    if (kreditorenstamm.ErrorResult(err, einleseSatz).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Clear
            inTable.Clear();

            // Sortierung
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each ledger-sheet row into one Buchung in ListeBuchung. A row is dropped when its
        /// account is empty, skipped by SkipKonto_Check or rejected by Ermitteln_Konto. It is also
        /// dropped when its document date does not parse, its amount nets to zero, or its period is
        /// "0". Every kept booking gets posting key "4" and the clearing account as GEGENKONTO. The
        /// offset account from the file only ends up in BU_FREIESFELD1 and BU_FREIESFELD2.
        /// </summary>
        private void Buchungen_Kontoblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");

            // Prepare
            var inTable = Faktoren.PrepareData(path, new[] { ";" }, this.encoding);

            // Lesen Inhalt
            var einleseSatz = 0;
            foreach (var col in inTable.Skip(1))
            {
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                // indexDoubleBuchungskreis keeps the raw period text. Without a Periode column it
                // stays empty, the booking gets no date, and the period test near the end does not
                // drop the row.
                var indexDoubleBuchungskreis = string.Empty;
                einleseSatz++;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int indexField;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out indexField))
                    {
                        // Quotes are removed first; an empty account number skips the row without
                        // any notice entry.
                        buchung.AltKonto = col[indexField].Replace("\"", string.Empty);
                        if (string.IsNullOrEmpty(buchung.AltKonto))
                        {
                            continue;
                        }

                        double test;
                        // The double round trip drops leading zeros, so "001200" becomes "1200"
                        // before the skip check and the conversion.
                        if (double.TryParse(buchung.AltKonto, out test))
                        {
                            buchung.AltKonto = test.ToString();
                        }

                        // 99999 bedeutet Diverse Konten
                        // In der Neuen Tabelle sind 3 Stellen angegeben, die überprüft werden müssen
                        var skipKonto = false;
                        double test2;
                        if (double.TryParse(buchung.AltKonto, out test2))
                        {
                            // The skip check receives the number without leading zeros when it is
                            // numeric, otherwise the raw text.
                            skipKonto = kontenrahmenAlt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmenAlt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // A skipped account leaves no trace in any list or notice.
                        if (skipKonto)
                        {
                            continue;
                        }

                        // Ermitteln_Konto may mark the booking as rejected. Such bookings only go
                        // to the notice list.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmenAlt, unterkonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            // Rejected bookings go to the shared notice list for bookings and
                            // never reach ListeBuchung.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out indexField))
                    {
                        // Umschlüsselung der Eigenschaft Buchungsmonat in das Datum für das Kalenderjahr
                        // Monat im Wirtschaftsjahr
                        indexDoubleBuchungskreis = col[indexField].Replace("\"", string.Empty);
                        // The period is taken as the month in the fiscal year. 0 is moved to 1 and
                        // 13 or more to 12, so BuchungsMonat always gets 1..12.
                        buchung.WjMonat = Convert.ToInt32(col[indexField].Replace("\"", string.Empty));
                        if (buchung.WjMonat == 0)
                        {
                            buchung.WjMonat = 1;
                        }
                        else if (buchung.WjMonat >= 13)
                        {
                            buchung.WjMonat = 12;
                        }

                        // Zugeordneter Buchungsmonat
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        // Monat im Kalenderjahr
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();

                        // Jahr im Kalenderjahr
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    // Belegdatum
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out indexField))
                    {
                        // Hyphens become dots before the test, so a year-month-day text turns into
                        // dotted form, and TryParse in the current culture then decides whether
                        // the row stays. A row without a Belegdatum column gets no document date
                        // but is not dropped.
                        buchung.BELEGDATUM = col[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        DateTime testDate;
                        // A row whose document date cannot be parsed is dropped.
                        if (!DateTime.TryParse(buchung.BELEGDATUM, out testDate))
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out indexField))
                    {
                        // The text "DIVERSE" (several offset accounts) is turned into "0" before
                        // the offset account is determined.
                        buchung.BU_FREIESFELD1 = col[indexField].Replace("\"", string.Empty).Replace("DIVERSE", "0");
                        // "DIVERSE" is replaced wherever it appears in the text. AltGegenkonto
                        // takes the result; an empty field leaves it empty until the clearing
                        // account fills it below.
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1;

                        // Ermitteln_Gegenkonto receives the same Unterkonto object as
                        // Ermitteln_Konto. Its result is kept only as text in BU_FREIESFELD2,
                        // while GEGENKONTO is set to the clearing account at the end.
                        buchung.BU_FREIESFELD2 = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmenAlt, unterkonto).ToString();
                    }

                    // Ist kein Gegenkonto befüllt, wird das Verrechnungskonto vorbelegt
                    if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                    {
                        // Example: with no Gegenkonto column or an empty field, AltGegenkonto
                        // becomes the clearing account number as text.
                        buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    long testLong = 0;
                    // A non-numeric old offset account falls back to the clearing account, so
                    // AltGegenkonto always holds a number.
                    if (long.TryParse(buchung.AltGegenkonto, out testLong))
                    {
                        buchung.AltGegenkonto = buchung.AltGegenkonto;
                    }
                    else
                    {
                        buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    // Buchungsbetrag: SOLL-Betrag kann positiv oder negativ sein
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sollbetrag", out indexField))
                    {
                        // Amounts use a dot as decimal separator, so they are parsed with en-US
                        // regardless of the system culture. An empty value throws and goes to
                        // ErrorResult.
                        buchung.BetragSoll = Math.Round(Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Habenbetrag", out indexField))
                    {
                        // Like the debit amount, the credit amount is rounded to cents; a missing
                        // column leaves the value as Buchung initialises it.
                        buchung.BetragHaben = Math.Round(Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // The amount is signed: debit minus credit. Example: debit 150.00 and credit 0
                    // gives 150.00; debit 0 and credit 80.50 gives -80.50. Rows that net to zero
                    // are dropped below.
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out indexField))
                    {
                        // Belegnummer is taken as text, so leading zeros are kept.
                        buchung.BELEGNR = col[indexField].Replace("\"", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out indexField))
                    {
                        // Semicolons in the booking text become hyphens, and quotes are removed.
                        buchung.BUCHUNGSTEXT = col[indexField].Replace("\"", string.Empty).Replace(";", "-");
                    }

                    // Ausschliessung VV-Wert
                    if (indexDoubleBuchungskreis.Equals("0"))
                    {
                        // Only the exact raw text "0" drops the row here, after all other fields
                        // were set. A period that was mapped from 0 to 1 above is therefore still
                        // dropped by this test.
                        continue;
                    }

                    // Fix
                    buchung.BUCHUNGSSL = "4";

                    // SKR-Gegenkonto
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    // Every booking added here carries posting key "4", the clearing account as
                    // GEGENKONTO, and the signed amount from debit minus credit.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception err)
                {
                    if (buchung.ErrorResult(err, einleseSatz).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Clear
            inTable.Clear();
        }

        /// <summary>
        /// Used in mode 1 to derive bookings from the balance list instead of ledger sheets. Each
        /// row whose account is non-empty, not skipped and not rejected yields up to three
        /// bookings. The first is the opening balance with key "7", booked against an
        /// opening-balance clearing account chosen by range. The other two are the year's debit
        /// total and the year's credit total, both with key "4" against the general clearing
        /// account. The credit total is booked with its sign reversed.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");

            // Prepare
            var inTable = Faktoren.PrepareData(path, new[] { ";" }, this.encoding);

            // Lesen Inhalt
            var einleseSatz = 0;
            // Each data row can add up to three bookings to ListeBuchung; the row counter counts
            // rows, not bookings.
            foreach (var col in inTable.Skip(1))
            {
                einleseSatz++;
                var saldo = new Saldo();
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();

                // The booking group stays 0 for every booking made from the balance list.
                var buchungskreisDouble = 0;
                var altKonto = string.Empty;
                var konto = string.Empty;
                var ukontoKonto = string.Empty;
                try
                {
                    int indexField;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Konto", out indexField) && !string.IsNullOrEmpty(col[indexField].Replace("\"", string.Empty)))
                    {
                        buchung.AltKonto = col[indexField].Replace("\"", string.Empty);
                        double test;
                        if (double.TryParse(buchung.AltKonto, out test))
                        {
                            buchung.AltKonto = test.ToString();
                        }

                        // 99999 bedeutet Diverse Konten
                        // In der Neuen Tabelle sind 3 Stellen angegeben, die überprüft werden müssen
                        var skipKonto = false;

                        double test2;
                        if (double.TryParse(buchung.AltKonto, out test2))
                        {
                            skipKonto = kontenrahmenAlt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmenAlt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (skipKonto)
                        {
                            continue;
                        }

                        // Ermitteln_Konto converts the old number. A rejected account goes to the
                        // notice list and produces none of the three bookings.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmenAlt, unterkonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        // The account data are kept aside because the booking object is replaced
                        // for each of the up to three bookings built from one row.
                        altKonto = buchung.AltKonto;
                        konto = buchung.KONTO;
                        ukontoKonto = buchung.UKONTO_KONTO;
                        // Rows on one of the three opening-balance clearing accounts are skipped.
                        // Otherwise they would be booked against themselves.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // EB-Wert SOLL
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Soll", out indexField))
                    {
                        // Opening debit and credit are rounded to cents; a missing column leaves
                        // the value as Saldo initialises it.
                        saldo.EbSoll = Math.Round(Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Haben", out indexField))
                    {
                        saldo.EbHaben = Math.Round(Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Example: opening debit 500.00 and opening credit 120.00 give 380.00; equal
                    // values give 0 and no opening booking.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    // One balance row yields up to three bookings: the opening balance, the yearly
                    // debit and the yearly credit. Zero amounts produce none.
                    if (saldo.EbSaldo != 0)
                    {
                        // Buchungssatz aufbauen
                        buchung = new Buchung();
                        // A fresh booking is built from the saved account values, so fields set on
                        // the earlier booking object do not carry over.
                        unterkonto = new Unterkonto();

                        // Move
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreisDouble;
                        buchung.BUCHUNGSSL = "7";
                        // AltKonto must be numeric here, because the range test converts it with
                        // Int64. A non-numeric old account throws before the opening booking is
                        // added, and the row goes to ErrorResult. When the opening balance is 0,
                        // this test is not reached.
                        buchung.AltKonto = altKonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = ukontoKonto;

                        // Gegenkonto depends on the range of AltKonto times the multiplier.
                        // Example: 1200 * 1 <= Neu_Skr_Bis_Sachkonten gives Neu_Skr_Sv_Sach.
                        // Values in the debtor range give Sv_Deb; everything else gives Sv_Kred.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        // Betrag
                        buchung.BETRAG = saldo.EbSaldo;

                        // WjMonat für Mindestfelder Redovisa4000
                        buchung.WjMonat = 1;
                        // The opening booking is dated in fiscal month 1, and its document date
                        // equals its posting date.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // weitere Mindestfelder
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        // The document number is built from the account and the fiscal month.
                        // Example: account 1200 in month 1 gives "1200_1".
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // Yearly totals are not rounded here, unlike the opening values.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Soll", out indexField))
                    {
                        saldo.JvkzSoll = Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture);
                    }

                    // A year debit total of 0 adds no booking; a missing column leaves the total
                    // as Saldo initialises it.
                    if (saldo.JvkzSoll != 0)
                    {
                        // Buchungssatz aufbauen
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        // Move
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreisDouble;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = altKonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = ukontoKonto;
                        // Year totals go against the general clearing account with key "4", not
                        // against the opening-balance accounts. Saldo_LetzterMonat_WjMonat is
                        // called with WjMonat of the freshly created booking, so both year-total
                        // bookings of a row get the same month and the same posting date.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // Betrag
                        buchung.BETRAG = saldo.JvkzSoll;

                        // Kalenderjahr
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        // Monat im Wirtschaftsjahr
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // weitere Mindestfelder
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        // Both year-total bookings of a row get the same document number, for
                        // example "1200_12" when the returned month is 12.
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Haben", out indexField))
                    {
                        saldo.JvkZHaben = Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture);
                    }

                    // A credit total of 0 adds no booking either.
                    if (saldo.JvkZHaben != 0)
                    {
                        // Buchungssatz aufbauen
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        // Move
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreisDouble;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = altKonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = ukontoKonto;
                        // Example: a credit total of 250.00 is booked as -250.00, so the debit and
                        // credit bookings of one row add up to the year's movement.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // Betrag
                        // Achtung Vorzeichenumkehr bei Möglichkeit Summe Haben
                        buchung.BETRAG = saldo.JvkZHaben * -1;

                        // Kalenderjahr
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        // Monat im Wirtschaftsjahr
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // weitere Mindestfelder
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception err)
                {
                    // An exception after one or two bookings were added keeps those bookings;
                    // ErrorResult only decides whether the next row is read.
                    if (buchung.ErrorResult(err, einleseSatz).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Clear
            inTable.Clear();
        }

        /// <summary>
        /// Reads the balance list into ListeSaldenSachkonten: one Saldo per account, with opening,
        /// year and closing values dated at fiscal-year end. Rows are skipped for an empty account,
        /// for the three opening-balance clearing accounts, and for accounts matched by
        /// SkipKonto_Check. In mode 0, each non-zero opening balance also becomes a booking with
        /// key "7", dated at fiscal-year start. The list is sorted numerically by KONTO at the end.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");

            // Prepare
            var inTable = Faktoren.PrepareData(path, new[] { ";" }, this.encoding);

            // Lesen Inhalt
            var einleseSatz = 0;
            // Each row adds at most one Saldo and, in mode 0, one opening booking.
            foreach (var col in inTable.Skip(1))
            {
                einleseSatz++;
                var saldo = new Saldo();

                var unterkonto = new Unterkonto();
                try
                {
                    // Stammdaten setzen
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    int indexField;
                    bool skipKonto;
                    double testDouble;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Konto", out indexField) && !string.IsNullOrEmpty(col[indexField].Replace("\"", string.Empty)))
                    {
                        saldo.AltKonto = col[indexField].Replace("\"", string.Empty);
                        double test;
                        if (double.TryParse(saldo.AltKonto, out test))
                        {
                            saldo.AltKonto = test.ToString();
                        }

                        // A sub-account part after a dot is cut off, so the balance is kept on the
                        // main account.
                        saldo.KONTO = kontenrahmenAlt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                        var konto_sachkonto = saldo.KONTO.Split('.');
                        if (konto_sachkonto.Length > 1)
                        {
                            saldo.KONTO = konto_sachkonto[0];
                        }

                        // KONTO must be numeric at this point. NEU_KontoNummernErweiternKonto gets
                        // it as Int64 together with the old number, and a non-numeric value sends
                        // the row to ErrorResult.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    // Diese Verrechnungskonten sollen nicht konvertiert werden
                    if (Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Sach) | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Deb) | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Kred))
                    {
                        // The clearing-account test uses the converted number, while the skip test
                        // below uses the old one. Example: an old account that converts to
                        // Neu_Skr_Sv_Sach is dropped here even if SkipKonto_Check would keep it.
                        continue;
                    }

                    // 99999 bedeutet Diverse Konten
                    skipKonto = false;
                    if (double.TryParse(saldo.AltKonto, out testDouble))
                    {
                        skipKonto = kontenrahmenAlt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmenAlt.SkipKonto_Check(saldo.AltKonto);
                    }

                    if (skipKonto)
                    {
                        continue;
                    }

                    // Kontenbeschriftungen
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Name", out indexField))
                    {
                        saldo.BEZEICHNUNG = col[indexField].Replace("\"", string.Empty);
                    }

                    // EB-Wert SOLL
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Soll", out indexField))
                    {
                        saldo.EbSoll = Math.Round(Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Haben", out indexField))
                    {
                        saldo.EbHaben = Math.Round(Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    // Saldo SOLL
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Soll", out indexField))
                    {
                        // The same debit total fills JvkzSoll and Soll12, and the credit total
                        // below fills JvkZHaben and Haben12. Unlike the opening values, these are
                        // not rounded.
                        saldo.JvkzSoll = Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture);
                        saldo.Soll12 = Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture);
                    }

                    // Saldo HABEN
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Haben", out indexField))
                    {
                        saldo.JvkZHaben = Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture);
                        saldo.Haben12 = Convert.ToDouble(col[indexField].Replace("\"", string.Empty), englishCulture);
                    }

                    // JahrBewegung is the year's net movement, rounded to cents. Example: debit 50
                    // and credit 30 give 20.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // End balance = opening balance + yearly debit - yearly credit. Example: 100 +
                    // 50 - 30 = 120.
                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JvkzSoll) - saldo.JvkZHaben, 2);

                    // The balance is added before the opening booking is built, so a skip or an
                    // exception in that part does not remove it.
                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);

                    // Preparing für FiBu + Zeitkonto
                    // jedes Datensatz wird für den Bereich KONTO als Sachkonto angesehen. Bedingung ist das max. und min Betrag
                    // für Sach- Personenkonten feststeht.
                    if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        // Sachkonto
                    }
                    else if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // Debitor
                    }

                    // Opening-balance bookings are only made here in mode 0 (ledger sheets). Mode
                    // 1 has already made them in Buchungen_Saldenliste, so making them again would
                    // double them.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // Buchungssatz aufbauen für den SV ist nur notwendig bei Nachlesen von Kontoblättern, bei der Nachlese der Saldenliste ist Import unnotwendig
                        var buchung = new Buchung();
                        // The opening booking is dated at fiscal-year start in fiscal month 1,
                        // with document number "SV", key "7" and the opening balance as its
                        // amount.
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto = saldo.AltKonto;
                        buchung.KONTO = saldo.KONTO;

                        // 99999 bedeutet Diverse Konten
                        skipKonto = false;
                        if (double.TryParse(buchung.AltKonto, out testDouble))
                        {
                            skipKonto = kontenrahmenAlt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmenAlt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (skipKonto)
                        {
                            continue;
                        }

                        buchung.BELEGNR = "SV";
                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                        // This split uses the converted KONTO without a multiplier, unlike the
                        // check on AltKonto above.
                        if (Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Sachkonto
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(saldo.KONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // Debitor
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            // Kreditor
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception err)
                {
                    if (saldo.ErrorResult(err, einleseSatz).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Clear
            inTable.Clear();

            // Sortierung
#pragma warning disable IDE0037 // Sprachstil: Typname kann abgeleitet werden
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
#pragma warning restore IDE0037 // Sprachstil: Typname kann abgeleitet werden
        }

        /// <summary>
        /// Normalises an asset number for comparison: numeric text loses its leading zeros, and any
        /// other text loses its spaces. Example: "00042" gives "42", and "A 17" gives "A17". The
        /// passes store Inventarnummer and build the DictAnlExist keys the same way, which is what
        /// lets the register search find the matching line.
        /// </summary>
        private string WgIdNormalisieren(string wert)
        {
            long zahl;
            if (long.TryParse(wert, out zahl))
            {
                return zahl.ToString();
            }

            return wert.Replace(" ", string.Empty);
        }

        // Anlagenbuchhaltung falls verfügbar
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Recreating the set discards keys from an earlier import on the same instance.
            this.DictAnlExist = new Dictionary<string, int>();
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            string[] fields;
            string inNr;
            long help;
            // Every asset number from the register's column 2 is collected first. Numeric numbers
            // lose their leading zeros (example: "00042" becomes "42"); others lose their spaces.
            foreach (var item in listeOriginalAnlagenSpiegel.Skip(1))
            {
                // Prepare
                try
                {
                    // Quoted parsing comes first. If TextFieldParser rejects the line, the catch
                    // parses it again with quotes as ordinary characters, and each field is
                    // stripped of quotes where it is used. The same two-step parsing is repeated
                    // in every asset pass.
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // WGID in der Datei Anlagenspiegel ist in der Regel ohne führende Nullen
                inNr = string.Empty;
                // A line with fewer than three fields makes fields[2] throw. Nothing in this loop
                // catches it, so the whole asset import ends in the caller's catch.
                if (long.TryParse(fields[2].Replace("\"", string.Empty), out help))
                {
                    inNr = help.ToString();
                }
                else
                {
                    inNr = fields[2].Replace("\"", string.Empty).Replace(" ", string.Empty);
                }

                // Wg-ID werte eintragen
                if (!this.DictAnlExist.ContainsKey(inNr))
                {
                    // A number that occurs on several register lines is added only once.
                    this.DictAnlExist.Add(inNr, 0);
                }
            }

            // Second loop: one asset per inventory data row. An asset is only added when the
            // FIBU-Konto column exists and its Inventarnummer is a key of DictAnlExist. Its
            // acquisition and commissioning dates must also parse whenever those columns exist.
            foreach (var item in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();
                var wg_id = string.Empty;

                // Prepare
                try
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Numerische Größen werden umgewandelt in double
                    int indexField;
                    long test2;
                    string[] konto_sachkonto;
                    long konto;
                    // Without a FIBU-Konto column every row is skipped. A non-numeric account
                    // leaves FibuKonto at its default, and the asset still goes on.
                    if (this.DictAnlStamm.TryGetValue("FIBU-Konto", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test2))
                        {
                            help = test2;
                            // The old account goes through Konverter_Konto_Kontenplan, and the
                            // result is stored as Int64; a non-numeric result throws and leads to
                            // the row dialog below.
                            wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(help), faktoren.KrWechselAktiv));
                            konto = wirtschaftsgut.FibuKonto;
                            konto_sachkonto = konto.ToString().Split('.');
                            if (konto_sachkonto.Length > 1)
                            {
                                wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                            }

                            wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    long test1;
                    // Normalising the same way as WgIdNormalisieren is what lets the DictAnlExist
                    // lookup and the register search below match, for example "0042" against "42".
                    if (this.DictAnlStamm.TryGetValue("Inventarnummer", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test1))
                        {
                            wirtschaftsgut.Inventarnummer = test1.ToString();
                        }
                        else
                        {
                            wirtschaftsgut.Inventarnummer = fields[indexField].Replace("\"", string.Empty).Replace(" ", string.Empty);
                        }

                        // auch die WgId in Anlagenspiegel extrahiert an
                        wirtschaftsgut.WgId = wirtschaftsgut.Inventarnummer;
                        wg_id = fields[indexField].Replace("\"", string.Empty);
                    }

                    // zusätzliche Checkfunktion
                    if (!this.DictAnlExist.ContainsKey(wirtschaftsgut.Inventarnummer))
                    {
                        continue;
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung1", out indexField))
                    {
                        wirtschaftsgut.InventarBezeichnung = fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung2", out indexField) && !string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                    {
                        // Bezeichnung2 is appended after one space only when it is not empty.
                        // Example: "Laptop" and "15 Zoll" give "Laptop 15 Zoll".
                        wirtschaftsgut.InventarBezeichnung = wirtschaftsgut.InventarBezeichnung + " " + fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("AfA-Art", out indexField))
                    {
                        // An empty depreciation type and type "3" become "80"/"keine Afa"; type
                        // "0" becomes "1"/"Linear". Other values stay as they are.
                        wirtschaftsgut.Afa_Art = fields[indexField].Replace("\"", string.Empty);

                        // Sonderlocke wenn keine Afa-Art enthalten ist
                        if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("0"))
                        {
                            wirtschaftsgut.Afa_Art = "1";
                            wirtschaftsgut.Afa_ArtText = "Linear";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("3"))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (this.DictAnlStamm.TryGetValue("Kennzeichen", out indexField))
                    {
                        // The flag value "2" overrides the depreciation type with GWG, whatever
                        // was set above.
                        if (fields[indexField].Replace("\"", string.Empty).Equals("2"))
                        {
                            wirtschaftsgut.Afa_Art = "4";
                            wirtschaftsgut.Afa_ArtText = "GWG";
                        }
                    }

                    DateTime testDate;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungsdatum", out indexField))
                    {
                        // An acquisition date that cannot be parsed drops the whole asset.
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate))
                        {
                            // The stored acquisition date keeps the file text with hyphens turned
                            // into dots, while the commissioning date below is re-formatted with
                            // ToShortDateString.
                            wirtschaftsgut.AKHKDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    DateTime testDate2;
                    if (this.DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate2))
                        {
                            // Afa_BeginnDatum is written in the current culture's short date form.
                            // An unparsable commissioning date drops the asset, just like a bad
                            // acquisition date.
                            wirtschaftsgut.Afa_BeginnDatum = testDate2.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    int testInt;
                    // A missing or non-integer useful life leaves NutzungsdauerMonate unchanged.
                    // Example: 5 years become 60 months.
                    if (this.DictAnlStamm.TryGetValue("Nutzungsdauer", out indexField) && int.TryParse(fields[indexField].Replace("\"", string.Empty), out testInt))
                    {
                        // Jahre, daher mal 12
                        wirtschaftsgut.NutzungsdauerMonate = testInt * 12;
                    }

                    double testDbl;
                    // Anschaffungswert becomes AKHKEndeWj, rounded to cents. It is set to 0 again
                    // below when the register shows a disposal.
                    if (this.DictAnlStamm.TryGetValue("Anschaffungswert", out indexField) && double.TryParse(fields[indexField].Replace("\"", string.Empty), out testDbl))
                    {
                        // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                        // In der Regel ist dies mit "Stand" gelegt
                        wirtschaftsgut.AKHKEndeWj = Math.Round(Convert.ToDouble(fields[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Anhang um die Daten für rest-AfA zu beschaffen
                    double nAfaVj = 0;
                    // Register columns are taken by fixed position from a plain Split(';'): 8
                    // fills AKHKBeginnWj, 11 Akhk_Zugang, 12 Akhk_Abgang, 15 Afa_Zugang, 18
                    // NAfaWjEnd, 19 StWertWjBeg and 21 StWertWjEnd.
                    foreach (var itemB in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            // The inventory number is compared to column 2 of each register line,
                            // both without leading zeros. The first match wins.
                            if (wirtschaftsgut.Inventarnummer == this.WgIdNormalisieren(itemB.Split(';').ElementAt(2).Replace("\"", string.Empty)))
                            {
                                // A field that is not a number throws FormatException, and the
                                // catch below only reports it. The search then continues, so a
                                // later line with the same number can still fill the values.
                                wirtschaftsgut.AKHKBeginnWj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(8).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(11).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(12).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                // No depreciation in this year overrides the type to "80"/"keine
                                // Afa".
                                if (inventarenwicklung.Afa_Zugang == 0)
                                {
                                    wirtschaftsgut.Afa_Art = "80";
                                    wirtschaftsgut.Afa_ArtText = "keine Afa";
                                }

                                // Wird zusätzlich gebraucht, muss gleich sein, da AnBu-Datensatz GWG nicht als Inventarstammdatum zur Verfügung steht
                                nAfaVj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                wirtschaftsgut.NAfaWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(18).Replace("\"", string.Empty), englishCulture), 2);
                                // Depreciation before this year = accumulated depreciation at year
                                // end (column 18) minus this year's depreciation (column 15).
                                // Example: 500 - 100 = 400.
                                wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - nAfaVj, 2);
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;
                                // StWertWjBeg and StWertWjEnd are mirrored into the development's
                                // opening and closing book values.
                                wirtschaftsgut.StWertWjBeg = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(19).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                                wirtschaftsgut.StWertWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(21).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;

                                break;
                            }
                        }
                        catch (Exception errAnlStamm)
                        {
                            // A faulty register line only shows a message. The search then goes on
                            // with the next line.
                            MessageBox.Show(errAnlStamm.Message + itemB.Split(';').ElementAt(0).Replace("\"", string.Empty));
                        }
                    }

                    // Anfangsbestand wird nur auf 1 bzw. 01 Ziel gesetzt, wenn dieser nicht von Zu- / Abgehend betroffen ist
                    if (inventarenwicklung.Akhk_Zugang > 0)
                    {
                        // Example: an asset added this year with Akhk_Zugang 800 gets opening cost
                        // and opening book value 0, so no carry-forward movement is written below.
                        wirtschaftsgut.AKHKBeginnWj = 0;
                        wirtschaftsgut.StWertWjBeg = 0;
                    }

                    // An asset disposed of this year keeps no closing cost or closing book value.
                    if (inventarenwicklung.Akhk_Abgang > 0)
                    {
                        wirtschaftsgut.AKHKEndeWj = 0;
                        wirtschaftsgut.StWertWjEnd = 0;
                    }

                    // REST-AfA anfangsbestand mussEnd ist aber Betrag aus Spiegel
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                    {
                        // Assets whose opening cost is 0, including those just set to 0 because of
                        // an addition, carry no earlier depreciation.
                        wirtschaftsgut.NAfaVj = 0;
                    }

                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    wirtschaftsgut.Restwert = 1d;
                    // Restwert 1 and the switches set to "1" are constants and are not read from
                    // any file.
                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";
                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";
                    inventarenwicklung.Buchungskreis = Convert.ToInt32(0);
                    inventarenwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarenwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    // The development record copies the master values field by field, so a master
                    // value changed after this point does not reach it.
                    inventarenwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarenwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarenwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarenwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarenwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Akhk_Zugang;
                    inventarenwicklung.Buchwert_Abgang = inventarenwicklung.Akhk_Abgang;
                    inventarenwicklung.Buchwert_Zuschreibung = inventarenwicklung.Akhk_Zuschreibung;
                    inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                    inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                    inventarenwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                    inventarenwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarenwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                    inventarenwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarenwicklung.UstObjekt = "1";
                    // Master and development records are added unconditionally here;
                    // Anlagenbuchhaltung_Bewegung only adds them for numbers not already present.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wirtschaftsgut);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarenwicklung);

                    // Werte für Inventarbewegung-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    // The carry-forward movement "100" is dated at fiscal-year start and carries
                    // the opening book value, opening cost and earlier depreciation.
                    inventarBewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung.BewegArtNr = "100";
                    inventarBewegung.BewegArtText = "\"Vortrag\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();
                    inventarBewegung.AhkBetrag = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarBewegung.NAfa = wirtschaftsgut.NAfaVj;
                    // The carry-forward movement is only written when there is an opening cost.
                    if (Convert.ToDouble(inventarBewegung.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                    }
                }
                catch (Exception err)
                {
                    // OK or closing the dialog goes on with the next inventory row. Cancel ends
                    // only this pass, and DatenEinlesen still calls the following passes.
                    var result = MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + err.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
                    switch (result)
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            continue;
                    }
                }
            }
        }

        /// <summary>
        /// Second asset pass: builds an addition movement "1300" ("Zugang plus") for each inventory
        /// row whose register line shows a cost addition. It repeats the row preparation of
        /// AnlagenbuchhaltungStamm, including the DictAnlExist filter, but adds nothing to the
        /// master or development lists. Each written movement increases
        /// faktoren.Anzahl_Inventar_Zugang.
        /// </summary>
        private void AnlagenbuchhaltungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            foreach (var item in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();
                var wgId = string.Empty;

                // Prepare
                string[] fields;
                try
                {
                    // Same two-step parsing as in AnlagenbuchhaltungStamm.
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Numerische Größen werden umgewandelt in double

                    int indexField;
                    long test2;
                    string[] konto_sachkonto;
                    long konto;
                    if (this.DictAnlStamm.TryGetValue("FIBU-Konto", out indexField))
                    {
                        // Account, inventory number, name, depreciation type and dates are derived
                        // exactly as in AnlagenbuchhaltungStamm, with the same skips for a bad
                        // date or a number missing from DictAnlExist.
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test2))
                        {
                            var kontoSachKontoAlt = test2;
                            wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(kontoSachKontoAlt), faktoren.KrWechselAktiv));

                            // wegen Nullen im Feld Kto_Nach_Vorzeichen
                            konto = wirtschaftsgut.FibuKonto;
                            konto_sachkonto = konto.ToString().Split('.');
                            if (konto_sachkonto.Length > 1)
                            {
                                wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                            }

                            wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    long test1;
                    if (this.DictAnlStamm.TryGetValue("Inventarnummer", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test1))
                        {
                            wirtschaftsgut.Inventarnummer = test1.ToString();
                        }
                        else
                        {
                            wirtschaftsgut.Inventarnummer = fields[indexField].Replace("\"", string.Empty).Replace(" ", string.Empty);
                        }

                        // auch die WgId in Anlagenspiegel extrahiert an
                        wirtschaftsgut.WgId = wirtschaftsgut.Inventarnummer;
                        wgId = fields[indexField].Replace("\"", string.Empty);
                    }

                    // zusätzliche Checkfunktion
                    if (!this.DictAnlExist.ContainsKey(wirtschaftsgut.Inventarnummer))
                    {
                        continue;
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung1", out indexField))
                    {
                        wirtschaftsgut.InventarBezeichnung = fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung2", out indexField) && !string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                    {
                        wirtschaftsgut.InventarBezeichnung = wirtschaftsgut.InventarBezeichnung + " " + fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("AfA-Art", out indexField))
                    {
                        wirtschaftsgut.Afa_Art = fields[indexField].Replace("\"", string.Empty);

                        // Sonderlocke wenn keine Afa-Art enthalten ist
                        if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("0"))
                        {
                            wirtschaftsgut.Afa_Art = "1";
                            wirtschaftsgut.Afa_ArtText = "Linear";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("3"))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (this.DictAnlStamm.TryGetValue("Kennzeichen", out indexField))
                    {
                        if (fields[indexField].Replace("\"", string.Empty).Equals("2"))
                        {
                            wirtschaftsgut.Afa_Art = "4";
                            wirtschaftsgut.Afa_ArtText = "GWG";
                        }
                    }

                    DateTime testDate;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungsdatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate))
                        {
                            wirtschaftsgut.AKHKDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    DateTime testDate2;
                    if (this.DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate2))
                        {
                            wirtschaftsgut.Afa_BeginnDatum = testDate2.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    int testInt;
                    if (this.DictAnlStamm.TryGetValue("Nutzungsdauer", out indexField) && int.TryParse(fields[indexField].Replace("\"", string.Empty), out testInt))
                    {
                        // Jahre, daher mal 12
                        wirtschaftsgut.NutzungsdauerMonate = testInt * 12;
                    }

                    double testDbl;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungswert", out indexField) && double.TryParse(fields[indexField].Replace("\"", string.Empty), out testDbl))
                    {
                        // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                        // In der Regel ist dies mit "Stand" gelegt
                        wirtschaftsgut.AKHKEndeWj = Math.Round(Convert.ToDouble(fields[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Anhang um die Daten für rest-AfA zu beschaffen
                    double nAfaVj = 0;
                    foreach (var itemB in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (wirtschaftsgut.Inventarnummer == this.WgIdNormalisieren(itemB.Split(';').ElementAt(2).Replace("\"", string.Empty)))
                            {
                                // The register search matches by normalised number as before; the
                                // addition amount comes from column 11.
                                wirtschaftsgut.AKHKBeginnWj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(8).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(11).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(12).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                if (inventarenwicklung.Afa_Zugang == 0)
                                {
                                    wirtschaftsgut.Afa_Art = "80";
                                    wirtschaftsgut.Afa_ArtText = "keine Afa";
                                }

                                // Wird zusätzlich gebraucht, muss gleich sein, da AnBu-Datensatz GWG nicht als Inventarstammdatum zur Verfügung steht
                                nAfaVj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                wirtschaftsgut.NAfaWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(18).Replace("\"", string.Empty), englishCulture), 2);
                                wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - nAfaVj, 2);
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;
                                // For additions, the opening book value is always 0.
                                wirtschaftsgut.StWertWjBeg = 0;
                                wirtschaftsgut.StWertWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(21).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;

                                break;
                            }
                        }
                        catch (Exception errAnlStamm)
                        {
                            MessageBox.Show(errAnlStamm.Message + itemB.Split(';').ElementAt(0).Replace("\"", string.Empty));
                        }
                    }

                    // Anfangsbestand wird nur auf 1 bzw. 01 Ziel gesetzt, wenn dieser nicht von Zu- / Abgehend betroffen ist
                    if (inventarenwicklung.Akhk_Zugang > 0)
                    {
                        wirtschaftsgut.AKHKBeginnWj = 0;
                        wirtschaftsgut.StWertWjBeg = 0;
                    }

                    // REST-AfA anfangsbestand musEnd ist aber Betrag aus Spiegel
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                    {
                        wirtschaftsgut.NAfaVj = 0;
                    }

                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    wirtschaftsgut.Restwert = 1d;
                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";
                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";
                    inventarenwicklung.Buchungskreis = Convert.ToInt32(0);
                    inventarenwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarenwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarenwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarenwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarenwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarenwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarenwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Akhk_Zugang;
                    inventarenwicklung.Buchwert_Abgang = inventarenwicklung.Akhk_Abgang;
                    inventarenwicklung.Buchwert_Zuschreibung = inventarenwicklung.Akhk_Zuschreibung;
                    inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                    inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                    inventarenwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                    inventarenwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarenwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                    inventarenwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarenwicklung.UstObjekt = "1";

                    // Werte für Inventarbewegung-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarBewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    // The movement is dated with the acquisition date text, in its hyphen-to-dot
                    // form.
                    inventarBewegung.BewegDatum = wirtschaftsgut.AKHKDatum;
                    inventarBewegung.BewegArtNr = "1300";
                    inventarBewegung.BewegArtText = "\"Zugang plus\"";
                    inventarBewegung.IntNrBeweg = "1";
                    // KzIntExt is "e" here, while the carry-forward and depreciation movements use
                    // "i".
                    inventarBewegung.KzIntExt = "e";
                    inventarBewegung.StWert = "0";
                    inventarBewegung.AhkBetrag = inventarenwicklung.Akhk_Zugang.ToString();
                    inventarBewegung.NAfa = 0;

                    // Für Counter
                    if (inventarenwicklung.Akhk_Zugang != 0)
                    {
                        // Assets without an addition add no movement and are not counted, while a
                        // negative addition does add one and is counted.
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        faktoren.Anzahl_Inventar_Zugang += 1;
                    }
                }
                catch (Exception err)
                {
                    // As in the other passes, Cancel ends only this pass; DatenEinlesen still
                    // calls the disposal, depreciation and total passes.
                    var result = MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + err.Message, "Hinweis Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
                    switch (result)
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            continue;
                    }
                }
            }
        }

        /// <summary>
        /// Third asset pass: builds a full-disposal movement "4100" for each asset with a parseable
        /// Abgangsdatum and a non-zero cost disposal in the register. It recomputes the
        /// depreciation at disposal from opening cost, opening book value and this year's
        /// depreciation. Each movement is counted in faktoren.Anzahl_Inventar_Abgang. Development
        /// values are filled, but the record is not added to any list.
        /// </summary>
        private void AnlagenbuchhaltungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            foreach (var item in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();
                var wgId = string.Empty;

                // Prepare
                string[] fields;
                try
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Numerische Größen werden umgewandelt in double
                    int indexField;
                    long test2;
                    string[] konto_sachkonto;
                    long konto;
                    if (this.DictAnlStamm.TryGetValue("FIBU-Konto", out indexField))
                    {
                        // Same account handling as in the other passes: convert, store as Int64,
                        // extend.
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test2))
                        {
                            var kontoSachKontoAlt = test2;
                            wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(kontoSachKontoAlt), faktoren.KrWechselAktiv));

                            // wegen Nullen im Feld Kto_Nach_Vorzeichen
                            konto = wirtschaftsgut.FibuKonto;
                            konto_sachkonto = konto.ToString().Split('.');
                            if (konto_sachkonto.Length > 1)
                            {
                                wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                            }

                            wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    long test1;
                    if (this.DictAnlStamm.TryGetValue("Inventarnummer", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test1))
                        {
                            wirtschaftsgut.Inventarnummer = test1.ToString();
                        }
                        else
                        {
                            wirtschaftsgut.Inventarnummer = fields[indexField].Replace("\"", string.Empty).Replace(" ", string.Empty);
                        }

                        // auch die WgId in Anlagenspiegel extrahiert an
                        wirtschaftsgut.WgId = wirtschaftsgut.Inventarnummer;
                        wgId = fields[indexField].Replace("\"", string.Empty);
                    }

                    // zusätzliche Checkfunktion
                    if (!this.DictAnlExist.ContainsKey(wirtschaftsgut.Inventarnummer))
                    {
                        continue;
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung1", out indexField))
                    {
                        wirtschaftsgut.InventarBezeichnung = fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung2", out indexField) && !string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                    {
                        wirtschaftsgut.InventarBezeichnung = wirtschaftsgut.InventarBezeichnung + " " + fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("AfA-Art", out indexField))
                    {
                        wirtschaftsgut.Afa_Art = fields[indexField].Replace("\"", string.Empty);

                        // Sonderlocke wenn keine Afa-Art enthalten ist
                        if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("0"))
                        {
                            wirtschaftsgut.Afa_Art = "1";
                            wirtschaftsgut.Afa_ArtText = "Linear";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("3"))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (this.DictAnlStamm.TryGetValue("Kennzeichen", out indexField))
                    {
                        if (fields[indexField].Replace("\"", string.Empty).Equals("2"))
                        {
                            wirtschaftsgut.Afa_Art = "4";
                            wirtschaftsgut.Afa_ArtText = "GWG";
                        }
                    }

                    DateTime testDate;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungsdatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate))
                        {
                            wirtschaftsgut.AKHKDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    DateTime testDate2;
                    if (this.DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate2))
                        {
                            wirtschaftsgut.Afa_BeginnDatum = testDate2.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    int testInt;
                    if (this.DictAnlStamm.TryGetValue("Nutzungsdauer", out indexField) && int.TryParse(fields[indexField].Replace("\"", string.Empty), out testInt))
                    {
                        // Jahre, daher mal 12
                        wirtschaftsgut.NutzungsdauerMonate = testInt * 12;
                    }

                    double testDbl;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungswert", out indexField) && double.TryParse(fields[indexField].Replace("\"", string.Empty), out testDbl))
                    {
                        // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                        // In der Regel ist dies mit "Stand" gelegt
                        wirtschaftsgut.AKHKEndeWj = Math.Round(Convert.ToDouble(fields[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Anhang um die Daten für rest-AfA zu beschaffen
                    double nAfaVj = 0;
                    // Without an Abgangsdatum column the date test is skipped and BewegDatum stays
                    // unset; the row can still produce a disposal if the register shows one.
                    if (this.DictAnlStamm.TryGetValue("Abgangsdatum", out indexField))
                    {
                        // Assets without a disposal date are not disposals and are skipped.
                        if (string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                        {
                            // VV-Datum negativ
                            continue;
                        }

                        DateTime testDate3;
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate3))
                        {
                            // The disposal date becomes the movement date, with hyphens changed to
                            // dots.
                            inventarBewegung.BewegDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    foreach (var itemB in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (wirtschaftsgut.Inventarnummer == this.WgIdNormalisieren(itemB.Split(';').ElementAt(2).Replace("\"", string.Empty)))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(8).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(11).Replace("\"", string.Empty), englishCulture), 2);
                                // The opening cost is read from column 8 and then reduced by this
                                // year's addition from column 11. Example: 1200 - 200 = 1000.
                                wirtschaftsgut.AKHKBeginnWj = wirtschaftsgut.AKHKBeginnWj - inventarenwicklung.Akhk_Zugang;
                                inventarenwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(12).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                if (inventarenwicklung.Afa_Zugang == 0)
                                {
                                    wirtschaftsgut.Afa_Art = "80";
                                    wirtschaftsgut.Afa_ArtText = "keine Afa";
                                }

                                // Wird zusätzlich gebraucht, muss gleich sein, da AnBu-Datensatz GWG nicht als Inventarstammdatum zur Verfügung steht
                                nAfaVj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);

                                // Wert für Restnutzungsdauer-AfA für Bewegungen
                                wirtschaftsgut.NAfaWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(18).Replace("\"", string.Empty), englishCulture), 2);

                                // bisher wichtiger Wert erzeugt die Deckung für 75A bzw. 75B und somit die Ausgabe 93A und 93B/93D
                                wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - nAfaVj, 2);
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;
                                wirtschaftsgut.StWertWjBeg = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(19).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                                // Buchwert_Abgang is taken from column 20 here, while the other
                                // passes copy it from the cost disposal.
                                inventarenwicklung.Buchwert_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(20).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;

                                // Abgang VV
                                wirtschaftsgut.StWertWjEnd = 0;
                                // The closing book value is 0 for a disposal, both on the master
                                // and in the development.
                                inventarenwicklung.Buchwert_EndeWj = 0;

                                break;
                            }
                        }
                        catch (Exception errAnlStamm)
                        {
                            MessageBox.Show(errAnlStamm.Message + itemB.Split(';').ElementAt(0).Replace("\"", string.Empty));
                        }
                    }

                    // ein VV-Datum ist generell immer auszusteuern
                    if (inventarenwicklung.Akhk_Abgang == 0)
                    {
                        // An asset with a disposal date but no cost disposal in its register line
                        // is skipped here.
                        continue;
                    }

                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    inventarenwicklung.Buchungskreis = Convert.ToInt32(0);
                    inventarenwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarenwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarenwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarenwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarenwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarenwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarenwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Akhk_Zugang;
                    inventarenwicklung.Buchwert_Zuschreibung = inventarenwicklung.Akhk_Zuschreibung;
                    inventarenwicklung.Buchwert_EndeWj = 0;
                    inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                    inventarenwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                    inventarenwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarenwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                    inventarenwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarenwicklung.UstObjekt = "1";

                    // Zusätzliche Felder für die Abgangserstellung in Redovisa500 / 100
                    if (inventarenwicklung.Akhk_Abgang != 0)
                    {
                        // This value is overwritten a few lines below by the recalculated
                        // depreciation at disposal.
                        inventarenwicklung.Afa_Abgang = Math.Round(wirtschaftsgut.NAfaWjEnd, 2);
                    }

                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Afa_Zugang;
                    inventarenwicklung.Buchwert_Afa = 0;
                    // Depreciation at disposal is the opening cost (already reduced by this year's
                    // addition) minus the opening book value plus this year's depreciation.
                    // Example: 1000 - 600 + 100 = 500.
                    wirtschaftsgut.NAfaWjEnd = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg + inventarenwicklung.Afa_Zugang;
                    // The movement's depreciation is computed the same way as NAfaWjEnd on the
                    // line above.
                    inventarBewegung.NAfa = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg + inventarenwicklung.Afa_Zugang;

                    inventarenwicklung.Afa_Abgang = wirtschaftsgut.NAfaWjEnd;
                    // Depreciation before this year = opening cost - opening book value. Example:
                    // 1000 - 600 = 400.
                    wirtschaftsgut.NAfaVj = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg;

                    // Inventarbewegung VV als Format Abgang (4100) dieser kann nicht mehr verarbeitet werden
                    // und kommt in Probleme bei 93
                    inventarBewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarBewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = inventarBewegung.BewegDatum;
                    // The movement keeps the disposal date set from Abgangsdatum; without that
                    // column, the date stays unset.
                    inventarBewegung.BewegArtNr = "4100";
                    inventarBewegung.BewegArtText = "\"Vollabgang\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "e";

                    // Die ganze Zeit beim Ablösen gab es unterschiedliche Deckungen 75A
                    // der AfA wird rausgerechnet ein anderer Wert wenn hier der totale NafaWjEnd drinnen steht
                    inventarBewegung.StWert = Convert.ToString(wirtschaftsgut.StWertWjBeg - inventarenwicklung.Afa_Zugang);
                    // Example for the book value above: opening book value 600 and this year's
                    // depreciation 100 give StWert "500". AhkBetrag is the cost disposal.
                    inventarBewegung.AhkBetrag = inventarenwicklung.Akhk_Abgang.ToString();

                    // Für Counter
                    if (inventarenwicklung.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        // Anzahl_Inventar_Abgang counts only the disposal movements actually
                        // written.
                        faktoren.Anzahl_Inventar_Abgang += 1;
                    }
                }
                catch (Exception err)
                {
                    var result = MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + err.Message, "Hinweis Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
                    switch (result)
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            continue;
                    }
                }
            }
        }

        // Abbildung der Inventarbewegung ( nachdem Inventarstamm und Inventarentwicklung) erstellt worden sind
        private void Anlagenbuchhaltung_Bewegung(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            foreach (var item in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();
                var wgId = string.Empty;

                // Prepare
                string[] fields;
                try
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Numerische Größen werden umgewandelt in double

                    int indexField;
                    long test2;
                    string[] konto_sachkonto;
                    long konto;
                    // Same account, number, type and date handling as in AnlagenbuchhaltungStamm,
                    // including the DictAnlExist filter.
                    if (this.DictAnlStamm.TryGetValue("FIBU-Konto", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test2))
                        {
                            var kontoSachKontoAlt = test2;
                            wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(kontoSachKontoAlt), faktoren.KrWechselAktiv));

                            // wegen Nullen im Feld Kto_Nach_Vorzeichen
                            konto = wirtschaftsgut.FibuKonto;
                            konto_sachkonto = konto.ToString().Split('.');
                            if (konto_sachkonto.Length > 1)
                            {
                                wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                            }

                            wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    long test1;
                    if (this.DictAnlStamm.TryGetValue("Inventarnummer", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test1))
                        {
                            wirtschaftsgut.Inventarnummer = test1.ToString();
                        }
                        else
                        {
                            wirtschaftsgut.Inventarnummer = fields[indexField].Replace("\"", string.Empty).Replace(" ", string.Empty);
                        }

                        // auch die WgId in Anlagenspiegel extrahiert an
                        wirtschaftsgut.WgId = wirtschaftsgut.Inventarnummer;
                        wgId = fields[indexField].Replace("\"", string.Empty);
                    }

                    // zusätzliche Checkfunktion
                    if (!this.DictAnlExist.ContainsKey(wirtschaftsgut.Inventarnummer))
                    {
                        continue;
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung1", out indexField))
                    {
                        wirtschaftsgut.InventarBezeichnung = fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung2", out indexField) && !string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                    {
                        wirtschaftsgut.InventarBezeichnung = wirtschaftsgut.InventarBezeichnung + " " + fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("AfA-Art", out indexField))
                    {
                        wirtschaftsgut.Afa_Art = fields[indexField].Replace("\"", string.Empty);

                        // Sonderlocke wenn keine Afa-Art enthalten ist
                        if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("0"))
                        {
                            wirtschaftsgut.Afa_Art = "1";
                            wirtschaftsgut.Afa_ArtText = "Linear";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("3"))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (this.DictAnlStamm.TryGetValue("Kennzeichen", out indexField))
                    {
                        if (fields[indexField].Replace("\"", string.Empty).Equals("2"))
                        {
                            wirtschaftsgut.Afa_Art = "4";
                            wirtschaftsgut.Afa_ArtText = "GWG";
                        }
                    }

                    DateTime testDate;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungsdatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate))
                        {
                            wirtschaftsgut.AKHKDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    DateTime testDate2;
                    if (this.DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate2))
                        {
                            wirtschaftsgut.Afa_BeginnDatum = testDate2.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    int testInt;
                    if (this.DictAnlStamm.TryGetValue("Nutzungsdauer", out indexField) && int.TryParse(fields[indexField].Replace("\"", string.Empty), out testInt))
                    {
                        // Jahre, daher mal 12
                        wirtschaftsgut.NutzungsdauerMonate = testInt * 12;
                    }

                    double testDbl;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungswert", out indexField) && double.TryParse(fields[indexField].Replace("\"", string.Empty), out testDbl))
                    {
                        // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                        // In der Regel ist dies mit "Stand" gelegt
                        wirtschaftsgut.AKHKEndeWj = Math.Round(Convert.ToDouble(fields[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Anhang um die Daten für rest-AfA zu beschaffen
                    double nAfaVj = 0;
                    // The register values are read from the same columns as in
                    // AnlagenbuchhaltungStamm.
                    foreach (var itemB in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (wirtschaftsgut.Inventarnummer == this.WgIdNormalisieren(itemB.Split(';').ElementAt(2).Replace("\"", string.Empty)))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(8).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(11).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(12).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                if (inventarenwicklung.Afa_Zugang == 0)
                                {
                                    wirtschaftsgut.Afa_Art = "80";
                                    wirtschaftsgut.Afa_ArtText = "keine Afa";
                                }

                                // Wird zusätzlich gebraucht, muss gleich sein, da AnBu-Datensatz GWG nicht als Inventarstammdatum zur Verfügung steht
                                nAfaVj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);

                                // Wert für Restnutzungsdauer-AfA für Bewegungen
                                wirtschaftsgut.NAfaWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(18).Replace("\"", string.Empty), englishCulture), 2);

                                // bisher wichtiger Wert erzeugt die Deckung für 75A bzw. 75B und somit die Ausgabe 93A und 93B/93D
                                wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - nAfaVj, 2);
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;
                                wirtschaftsgut.StWertWjBeg = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(19).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                                wirtschaftsgut.StWertWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(21).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;

                                break;
                            }
                        }
                        catch (Exception errAnlStamm)
                        {
                            MessageBox.Show(errAnlStamm.Message + itemB.Split(';').ElementAt(0).Replace("\"", string.Empty));
                        }
                    }

                    // Anfangsbestand wird nur auf 1 bzw. 01 Ziel gesetzt, wenn dieser nicht von Zu- / Abgehend betroffen ist
                    if (inventarenwicklung.Akhk_Zugang > 0)
                    {
                        wirtschaftsgut.AKHKBeginnWj = 0;
                        wirtschaftsgut.StWertWjBeg = 0;
                    }

                    if (inventarenwicklung.Akhk_Abgang > 0)
                    {
                        wirtschaftsgut.AKHKEndeWj = 0;
                        wirtschaftsgut.StWertWjEnd = 0;
                    }

                    // REST-AfA anfangsbestand musEnd ist aber Betrag aus Spiegel
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                    {
                        wirtschaftsgut.NAfaVj = 0;
                    }

                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    wirtschaftsgut.Restwert = 1d;
                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";
                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";
                    inventarenwicklung.Buchungskreis = Convert.ToInt32(0);
                    inventarenwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarenwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarenwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarenwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarenwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarenwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarenwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Akhk_Zugang;
                    inventarenwicklung.Buchwert_Abgang = inventarenwicklung.Akhk_Abgang;
                    inventarenwicklung.Buchwert_Zuschreibung = inventarenwicklung.Akhk_Zuschreibung;
                    inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                    inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                    inventarenwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                    inventarenwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarenwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                    inventarenwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarenwicklung.UstObjekt = "1";
                    // Inventory master and development records are only added here when
                    // AnlagenbuchhaltungStamm has not added them.
                    if (!thirdPartyProvidersImport.ListeInventarstamm.Any(w => w.Inventarnummer == wirtschaftsgut.Inventarnummer))
                    {
                        // Example: after Cancel in AnlagenbuchhaltungStamm, the assets it had not
                        // reached yet are added here.
                        thirdPartyProvidersImport.ListeInventarstamm.Add(wirtschaftsgut);
                    }

                    if (!thirdPartyProvidersImport.ListeInventarEntwicklung.Any(e => e.Inventarnummer == inventarenwicklung.Inventarnummer))
                    {
                        thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarenwicklung);
                    }

                    // Werte für Inventarbewegung-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                    // Bmgl is the opening cost and BmglRestNd the full useful life in months. NAfa
                    // ends up as this year's depreciation, Afa_Zugang, which is assigned last.
                    inventarBewegung.Bmgl = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarBewegung.BmglRestNd = wirtschaftsgut.NutzungsdauerMonate.ToString();
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    // Normal depreciation is dated at the end of the fiscal year.
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = "7000";
                    inventarBewegung.BewegArtText = "\"Normal-Afa\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = string.Empty;
                    inventarBewegung.AhkBetrag = string.Empty;
                    inventarBewegung.NAfa = inventarenwicklung.Afa_Zugang;
                    // There is no zero check, so an asset without depreciation this year still
                    // gets a movement "7000" with NAfa 0.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception err)
                {
                    var result = MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + err.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
                    switch (result)
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            continue;
                    }
                }
            }
        }

        // Erstellung der Summensätze ( muss wegen Fehlermeldungen im Code separat erstellt werden)
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            foreach (var item in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();
                var wgId = string.Empty;

                // Prepare
                string[] fields;
                try
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Numerische Größen werden umgewandelt in double

                    int indexField;
                    long test2;
                    string[] konto_sachkonto;
                    long konto;
                    // Same preparation as in the other passes, so an asset is only totalled when
                    // it passes the same filters.
                    if (this.DictAnlStamm.TryGetValue("FIBU-Konto", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test2))
                        {
                            var kontoSachKontoAlt = test2;
                            wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(kontoSachKontoAlt), faktoren.KrWechselAktiv));

                            // wegen Nullen im Feld Kto_Nach_Vorzeichen
                            konto = wirtschaftsgut.FibuKonto;
                            konto_sachkonto = konto.ToString().Split('.');
                            if (konto_sachkonto.Length > 1)
                            {
                                wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                            }

                            wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    long test1;
                    if (this.DictAnlStamm.TryGetValue("Inventarnummer", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test1))
                        {
                            wirtschaftsgut.Inventarnummer = test1.ToString();
                        }
                        else
                        {
                            wirtschaftsgut.Inventarnummer = fields[indexField].Replace("\"", string.Empty).Replace(" ", string.Empty);
                        }

                        // auch die WgId in Anlagenspiegel extrahiert an
                        wirtschaftsgut.WgId = wirtschaftsgut.Inventarnummer;
                        wgId = fields[indexField].Replace("\"", string.Empty);
                    }

                    // zusätzliche Checkfunktion
                    if (!this.DictAnlExist.ContainsKey(wirtschaftsgut.Inventarnummer))
                    {
                        continue;
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung1", out indexField))
                    {
                        wirtschaftsgut.InventarBezeichnung = fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung2", out indexField) && !string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                    {
                        wirtschaftsgut.InventarBezeichnung = wirtschaftsgut.InventarBezeichnung + " " + fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("AfA-Art", out indexField))
                    {
                        wirtschaftsgut.Afa_Art = fields[indexField].Replace("\"", string.Empty);

                        // Sonderlocke wenn keine Afa-Art enthalten ist
                        if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("0"))
                        {
                            wirtschaftsgut.Afa_Art = "1";
                            wirtschaftsgut.Afa_ArtText = "Linear";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("3"))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (this.DictAnlStamm.TryGetValue("Kennzeichen", out indexField))
                    {
                        if (fields[indexField].Replace("\"", string.Empty).Equals("2"))
                        {
                            wirtschaftsgut.Afa_Art = "4";
                            wirtschaftsgut.Afa_ArtText = "GWG";
                        }
                    }

                    DateTime testDate;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungsdatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate))
                        {
                            wirtschaftsgut.AKHKDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    DateTime testDate2;
                    if (this.DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate2))
                        {
                            wirtschaftsgut.Afa_BeginnDatum = testDate2.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    int testInt;
                    if (this.DictAnlStamm.TryGetValue("Nutzungsdauer", out indexField) && int.TryParse(fields[indexField].Replace("\"", string.Empty), out testInt))
                    {
                        // Jahre, daher mal 12
                        wirtschaftsgut.NutzungsdauerMonate = testInt * 12;
                    }

                    double testDbl;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungswert", out indexField) && double.TryParse(fields[indexField].Replace("\"", string.Empty), out testDbl))
                    {
                        // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                        // In der Regel ist dies mit "Stand" gelegt
                        wirtschaftsgut.AKHKEndeWj = Math.Round(Convert.ToDouble(fields[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Anhang um die Daten für rest-AfA zu beschaffen
                    double nAfaVj = 0;
                    foreach (var itemB in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (wirtschaftsgut.Inventarnummer == this.WgIdNormalisieren(itemB.Split(';').ElementAt(2).Replace("\"", string.Empty)))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(8).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(11).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(12).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                if (inventarenwicklung.Afa_Zugang == 0)
                                {
                                    wirtschaftsgut.Afa_Art = "80";
                                    wirtschaftsgut.Afa_ArtText = "keine Afa";
                                }

                                // Wird zusätzlich gebraucht, muss gleich sein, da AnBu-Datensatz GWG nicht als Inventarstammdatum zur Verfügung steht
                                nAfaVj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);

                                // Wert für Restnutzungsdauer-AfA für Bewegungen
                                wirtschaftsgut.NAfaWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(18).Replace("\"", string.Empty), englishCulture), 2);

                                // bisher wichtiger Wert erzeugt die Deckung für 75A bzw. 75B und somit die Ausgabe 93A und 93B/93D
                                wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - nAfaVj, 2);
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;
                                wirtschaftsgut.StWertWjBeg = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(19).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                                wirtschaftsgut.StWertWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(21).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;

                                break;
                            }
                        }
                        catch (Exception errAnlStamm)
                        {
                            MessageBox.Show(errAnlStamm.Message + itemB.Split(';').ElementAt(0).Replace("\"", string.Empty));
                        }
                    }

                    // Anfangsbestand wird nur auf 1 bzw. 01 Ziel gesetzt, wenn dieser nicht von Zu- / Abgehend betroffen ist
                    if (inventarenwicklung.Akhk_Zugang > 0)
                    {
                        wirtschaftsgut.AKHKBeginnWj = 0;
                        wirtschaftsgut.StWertWjBeg = 0;
                    }

                    if (inventarenwicklung.Akhk_Abgang > 0)
                    {
                        wirtschaftsgut.AKHKEndeWj = 0;
                        wirtschaftsgut.StWertWjEnd = 0;
                    }

                    // REST-AfA anfangsbestand musEnd ist aber Betrag aus Spiegel
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                    {
                        wirtschaftsgut.NAfaVj = 0;
                    }

                    // Werte für Inventarbewegung-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.BewegArtNr = "8000";
                    inventarBewegung.BewegArtText = "\"Summe\"";
                    // The total starts from the opening book value and is then set to "0" in two
                    // cases below.
                    inventarBewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();
                    // Without opening cost, and likewise for disposals below, the total carries
                    // book value 0.
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                    {
                        inventarBewegung.StWert = "0";
                    }

                    // The total carries the closing cost, which is 0 after a disposal.
                    inventarBewegung.AhkBetrag = wirtschaftsgut.AKHKEndeWj.ToString();
                    // NAfa is the accumulated depreciation at year end from the register, not this
                    // year's amount.
                    inventarBewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                    inventarBewegung.SAfa = 0;
                    if (inventarenwicklung.Akhk_Abgang != 0)
                    {
                        inventarBewegung.StWert = "0";
                    }

                    inventarBewegung.FoerderErst = string.Empty;
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = inventarBewegung.BewegArtNr;
                    inventarBewegung.BewegArtText = inventarBewegung.BewegArtText;
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    // Every asset that passes the filters gets exactly one total, dated at
                    // fiscal-year end, even when all its values are 0.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception err)
                {
                    var result = MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + err.Message, "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
                    switch (result)
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            continue;
                    }
                }
            }
        }

        /// <summary>
        /// Like AnlagenbuchhaltungStamm, builds master, development and carry-forward records, but
        /// it adds to DictAnlExist without creating it anew. It matches register lines by the raw
        /// inventory text instead of the normalised number. After computing NAfaVj it sets
        /// NAfaWjEnd to this year's depreciation, so the development's Afa_EndeWj holds that
        /// amount.
        /// </summary>
        private void Anlagenbuchhaltung_Stamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");

            // (Original  enthält vorab die in Buchungen erkannten WG-ID), für Inventarstamm  und Inventarentwicklung werden die Wg_id korrigiert
            // Das passiert im Inventarstamm, Inventarentwicklung und Inventarbewegung
            // WGID in der Datei Anlagenspiegel ist in der Regel ohne führende Nullen
            string[] fields;
            string inNr;
            long help;
            // The register is walked first to add its normalised numbers to DictAnlExist; the
            // dictionary must already exist, because this method does not create it.
            foreach (var item in listeOriginalAnlagenEntwicklung.Skip(1))
            {
                // Prepare
                try
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // WGID in der Datei Anlagenspiegel ist in der Regel ohne führende Nullen
                inNr = string.Empty;
                if (long.TryParse(fields[2].Replace("\"", string.Empty), out help))
                {
                    inNr = help.ToString();
                }
                else
                {
                    inNr = fields[2].Replace("\"", string.Empty).Replace(" ", string.Empty);
                }

                // Wg-ID werte eintragen
                if (!this.DictAnlExist.ContainsKey(inNr))
                {
                    this.DictAnlExist.Add(inNr, 0);
                }
            }

            // The inventory loop follows AnlagenbuchhaltungStamm for account, number, type and
            // dates.
            foreach (var item in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                // Parameter
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();
                var wg_id = string.Empty;

                // Prepare
                try
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Numerische Größen werden umgewandelt in double
                    int indexField;
                    long test2;
                    string[] konto_sachkonto;
                    long konto;
                    if (this.DictAnlStamm.TryGetValue("FIBU-Konto", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test2))
                        {
                            var kontoSachKontoAlt = test2;
                            wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(kontoSachKontoAlt), faktoren.KrWechselAktiv));

                            konto = wirtschaftsgut.FibuKonto;

                            // Anpassung wegen Nullen im Feld Kto_Nach_Vorzeichen
                            konto_sachkonto = konto.ToString().Split('.');
                            if (konto_sachkonto.Length > 1)
                            {
                                wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                            }

                            wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    long test1;
                    if (this.DictAnlStamm.TryGetValue("Inventarnummer", out indexField))
                    {
                        if (long.TryParse(fields[indexField].Replace("\"", string.Empty), out test1))
                        {
                            wirtschaftsgut.Inventarnummer = test1.ToString();
                        }
                        else
                        {
                            wirtschaftsgut.Inventarnummer = fields[indexField].Replace("\"", string.Empty).Replace(" ", string.Empty);
                        }

                        // auch die WgId in Anlagenspiegel extrahiert an
                        wirtschaftsgut.WgId = wirtschaftsgut.Inventarnummer;
                        wg_id = fields[indexField].Replace("\"", string.Empty);
                    }

                    // zusätzliche Checkfunktion
                    if (!this.DictAnlExist.ContainsKey(wirtschaftsgut.Inventarnummer))
                    {
                        continue;
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung1", out indexField))
                    {
                        wirtschaftsgut.InventarBezeichnung = fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("Bezeichnung2", out indexField) && !string.IsNullOrEmpty(fields[indexField].Replace("\"", string.Empty)))
                    {
                        wirtschaftsgut.InventarBezeichnung = wirtschaftsgut.InventarBezeichnung + " " + fields[indexField].Replace("\"", string.Empty);
                    }

                    if (this.DictAnlStamm.TryGetValue("AfA-Art", out indexField))
                    {
                        wirtschaftsgut.Afa_Art = fields[indexField].Replace("\"", string.Empty);

                        // Sonderlocke wenn keine Afa-Art enthalten ist
                        if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("0"))
                        {
                            wirtschaftsgut.Afa_Art = "1";
                            wirtschaftsgut.Afa_ArtText = "Linear";
                        }
                        else if (wirtschaftsgut.Afa_Art.Equals("3"))
                        {
                            wirtschaftsgut.Afa_Art = "80";
                            wirtschaftsgut.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (this.DictAnlStamm.TryGetValue("Kennzeichen", out indexField))
                    {
                        if (fields[indexField].Replace("\"", string.Empty).Equals("2"))
                        {
                            wirtschaftsgut.Afa_Art = "4";
                            wirtschaftsgut.Afa_ArtText = "GWG";
                        }
                    }

                    DateTime testDate;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungsdatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate))
                        {
                            wirtschaftsgut.AKHKDatum = fields[indexField].Replace("\"", string.Empty).Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    // Monat der Inbetriebnahme
                    DateTime testDate2;
                    if (this.DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out indexField))
                    {
                        if (DateTime.TryParse(fields[indexField].Replace("\"", string.Empty), out testDate2))
                        {
                            wirtschaftsgut.Afa_BeginnDatum = testDate2.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    int testInt;
                    if (this.DictAnlStamm.TryGetValue("Nutzungsdauer", out indexField) && int.TryParse(fields[indexField].Replace("\"", string.Empty), out testInt))
                    {
                        // Jahre, daher mal 12
                        wirtschaftsgut.NutzungsdauerMonate = testInt * 12;
                    }

                    double testDbl;
                    if (this.DictAnlStamm.TryGetValue("Anschaffungswert", out indexField) && double.TryParse(fields[indexField].Replace("\"", string.Empty), out testDbl))
                    {
                        // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                        // In der Regel ist dies mit "Stand" gelegt
                        wirtschaftsgut.AKHKEndeWj = Math.Round(Convert.ToDouble(fields[indexField].Replace("\"", string.Empty), englishCulture), 2);
                    }

                    // Anhang um die Daten für rest-AfA zu beschaffen
                    double nAfaVj = 0;
                    foreach (var itemB in listeOriginalAnlagenEntwicklung)
                    {
                        try
                        {
                            // Matching compares the raw inventory text with the raw column 2, so
                            // "0042" and "42" do not match here.
                            if (wg_id == itemB.Split(';').ElementAt(2).Replace("\"", string.Empty))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(8).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(11).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(12).Replace("\"", string.Empty), englishCulture), 2);
                                inventarenwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                if (inventarenwicklung.Afa_Zugang == 0)
                                {
                                    wirtschaftsgut.Afa_Art = "80";
                                    wirtschaftsgut.Afa_ArtText = "keine Afa";
                                }

                                // Wird zusätzlich gebraucht, muss gleich sein, da AnBu-Datensatz GWG nicht als Inventarstammdatum zur Verfügung steht
                                nAfaVj = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(15).Replace("\"", string.Empty), englishCulture), 2);
                                wirtschaftsgut.NAfaWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(18).Replace("\"", string.Empty), englishCulture), 2);
                                wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - nAfaVj, 2);
                                // Right after this, NAfaWjEnd is replaced by this year's
                                // depreciation, so Afa_EndeWj below gets that amount instead of
                                // the value from column 18.
                                inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;

                                // Eigenschaften
                                wirtschaftsgut.NAfaWjEnd = inventarenwicklung.Afa_Zugang;
                                wirtschaftsgut.StWertWjBeg = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(19).Replace("\"", string.Empty), englishCulture), 2);
                                wirtschaftsgut.StWertWjEnd = Math.Round(Convert.ToDouble(itemB.Split(';').ElementAt(21).Replace("\"", string.Empty), englishCulture), 2);

                                break;
                            }
                        }
                        catch (Exception errAnlStamm)
                        {
                            MessageBox.Show(errAnlStamm.Message + itemB.Split(';').ElementAt(0).Replace("\"", string.Empty));
                        }
                    }

                    // Anfangsbestand wird nur auf 1 bzw. 01 Ziel gesetzt, wenn dieser nicht von Zu- / Abgehend betroffen ist
                    if (inventarenwicklung.Akhk_Zugang > 0)
                    {
                        wirtschaftsgut.AKHKBeginnWj = 0;
                        wirtschaftsgut.StWertWjBeg = 0;
                    }

                    if (inventarenwicklung.Akhk_Abgang > 0)
                    {
                        wirtschaftsgut.AKHKEndeWj = 0;
                        wirtschaftsgut.StWertWjEnd = 0;
                    }

                    // REST-AfA anfangsbestand musEnd ist aber Betrag aus Spiegel
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                    {
                        wirtschaftsgut.NAfaVj = 0;
                    }

                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    wirtschaftsgut.Restwert = 1d;
                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";
                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";
                    inventarenwicklung.Buchungskreis = Convert.ToInt32(0);
                    inventarenwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarenwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarenwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarenwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarenwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarenwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarenwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Akhk_Zugang;
                    inventarenwicklung.Buchwert_Abgang = inventarenwicklung.Akhk_Abgang;
                    inventarenwicklung.Buchwert_Zuschreibung = inventarenwicklung.Akhk_Zuschreibung;
                    inventarenwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                    inventarenwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                    inventarenwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                    inventarenwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarenwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                    inventarenwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarenwicklung.UstObjekt = "1";
                    // Records are added without a duplicate check.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wirtschaftsgut);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarenwicklung);

                    // Werte für Inventarbewegung-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung.BewegArtNr = "100";
                    inventarBewegung.BewegArtText = "\"Vortrag\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();
                    inventarBewegung.AhkBetrag = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarBewegung.NAfa = wirtschaftsgut.NAfaVj;
                    // The carry-forward movement "100" is only written for a non-zero opening
                    // cost.
                    if (Convert.ToDouble(inventarBewegung.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                    }
                }
                catch (Exception err)
                {
                    var result = MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + err.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
                    switch (result)
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            continue;
                    }
                }
            }
        }

        // Abbildung der Inventarbewegung ( nachdem Inventarstamm und Inventarentwicklung) erstellt worden sind
        // bzw. sind lediglich 7000 Normal-AfA-Sätze vorhanden
        private void Anlagenbuchhaltung_BewegungNeu(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            // The loop starts at 1 so the header row is skipped.
            for (int count = 1; count < listeOriginalAnlagenEntwicklung.Count; count++)
            {
                string[] fields;

                // Parameter
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();

                // Prepare
                try
                {
                    // The line at position count is parsed with the same two-step parsing; the
                    // list's first entry is the header.
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    // Column 0 fills both WgId and Inventarnummer unchanged, so leading zeros are
                    // kept here, unlike in the passes that normalise.
                    wirtschaftsgut.WgId = fields[0].Replace("\"", string.Empty);
                    wirtschaftsgut.Inventarnummer = fields[0].Replace("\"", string.Empty);
                    wirtschaftsgut.InventarBezeichnung = fields[1].Replace("\"", string.Empty);
                    // Column 2 must be an integer account number; otherwise Convert throws and the
                    // line is only reported.
                    long test = Convert.ToInt64(fields[2].Replace("\"", string.Empty));
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));

                    // wegen Nullen im Feld Kto_Nach_Vorzeichen
                    string[] konto_sachkonto;
                    var konto = wirtschaftsgut.FibuKonto;
                    konto_sachkonto = konto.ToString().Split('.');
                    if (konto_sachkonto.Length > 1)
                    {
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                    }

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                    // Field 3 holds the acquisition date as six digits (ddMMyy). A shorter value
                    // throws, and the row is only reported.
                    var tag = fields[3].Replace("\"", string.Empty).Substring(0, 2);
                    var monat = fields[3].Replace("\"", string.Empty).Substring(2, 2);
                    // Two-digit years are expanded against characters 8 and 9 of Wj_Ende, which
                    // are the last two year digits when it has the form dd.MM.yyyy. Example: with
                    // an end year ending in 24, "98" gets "19" and "15" gets "20".
                    var jahr = fields[3].Replace("\"", string.Empty).Substring(4, 2);

                    // Jahr größer als das Jahr des Wirtschaftsjahresendes: 20. Jahrhundert, ansonsten 21. Jahrhundert
                    if (Convert.ToInt64(jahr) > Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2)))
                    {
                        // 20. Jahrhundert
                        wirtschaftsgut.AKHKDatum = tag + "." + monat + "." + "19" + jahr;
                    }
                    else
                    {
                        // 21. Jahrhundert
                        wirtschaftsgut.AKHKDatum = tag + "." + monat + "." + "20" + jahr;
                    }

                    // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                    // In der Regel ist dies mit "Stand" gelegt
                    wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(fields[6].Replace("\"", string.Empty), englishCulture);
                    double akhkmitte = Convert.ToDouble(fields[7].Replace("\"", string.Empty), englishCulture);
                    double akhkend = Convert.ToDouble(fields[8].Replace("\"", string.Empty), englishCulture);
                    double akhkbeginn = Convert.ToDouble(fields[5].Replace("\"", string.Empty), englishCulture);
                    double afaabgang = Convert.ToDouble(fields[15].Replace("\"", string.Empty), englishCulture);
                    // Column 6 fills AKHKBeginnWj, 16 AKHKEndeWj, 12 NAfaWjEnd and 11 this year's
                    // depreciation; akhkmitte from column 7 is used for the GWG test below.
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(fields[16].Replace("\"", string.Empty), englishCulture);
                    double afazugang = Convert.ToDouble(fields[11].Replace("\"", string.Empty), englishCulture);
                    wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(fields[12].Replace("\"", string.Empty), englishCulture);
                    // Depreciation before this year = accumulated depreciation (column 12) minus
                    // this year's depreciation (column 11), rounded to cents.
                    wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - afazugang, 2);
                    wirtschaftsgut.Afa_Art = fields[17].Replace("\"", string.Empty);

                    // Umschlüsselung der AfA-Art
                    wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("L", "1");
                    // The letter codes are replaced in order: L to 1, K to 81, X to 81, D to 2, G
                    // to 4. A code with any other letter stays as it is.
                    wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("K", "81");
                    wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("X", "81");
                    wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("D", "2");
                    wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("G", "4");
                    // Field 19 already holds months, so it is not multiplied.
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(fields[19].Replace("\"", string.Empty));

                    // hier steht die anzahl Monate die Nutzung erfahren soll drinnen
                    wirtschaftsgut.Restwert = 1d;
                    // StWertWjBeg comes from column 5, the same column that fills
                    // Buchwert_BeginnWj below.
                    wirtschaftsgut.StWertWjBeg = Convert.ToDouble(fields[5].Replace("\"", string.Empty), englishCulture);
                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";
                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";
                    inventarenwicklung.Buchungskreis = Convert.ToInt32(0);
                    inventarenwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarenwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarenwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    // GesNd and GesRestNd both take the months from column 19.
                    inventarenwicklung.GesNd = Convert.ToInt32(fields[19].Replace("\"", string.Empty));
                    inventarenwicklung.GesRestNd = Convert.ToInt32(fields[19].Replace("\"", string.Empty));
                    inventarenwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarenwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    // Column 7 fills Akhk_Zugang, 8 Akhk_Abgang, 9 Akhk_UmbuchungPlus, 10
                    // Buchwert_Zuschreibung and 15 Buchwert_EndeWj.
                    inventarenwicklung.Akhk_Zugang = Convert.ToDouble(fields[7].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Akhk_Abgang = Convert.ToDouble(fields[8].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Akhk_EndeWj = Convert.ToDouble(fields[16].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(fields[9].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarenwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarenwicklung.Afa_Zugang = Convert.ToDouble(fields[11].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Afa_EndeWj = Convert.ToDouble(fields[12].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Buchwert_BeginnWj = Convert.ToDouble(fields[5].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Buchwert_Zuschreibung = Convert.ToDouble(fields[10].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.Buchwert_Zugang = inventarenwicklung.Akhk_Zugang;
                    inventarenwicklung.Buchwert_Afa = inventarenwicklung.Afa_Zugang;
                    inventarenwicklung.Buchwert_EndeWj = Convert.ToDouble(fields[15].Replace("\"", string.Empty), englishCulture);
                    inventarenwicklung.UstObjekt = "1";
                    // A mid-year value above 0 combined with a closing book value of exactly 1
                    // marks the asset as GWG.
                    if (akhkmitte > 0 && inventarenwicklung.Buchwert_EndeWj == 1)
                    {
                        // GWG: AfA-Art 4
                        wirtschaftsgut.Afa_Art = "4";
                    }

                    // Werte für Inventarbewegung-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                    inventarBewegung.Bmgl = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarBewegung.BmglRestNd = wirtschaftsgut.NutzungsdauerMonate.ToString();
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = "7000";
                    inventarBewegung.BewegArtText = "\"Normal-Afa\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = string.Empty;
                    inventarBewegung.AhkBetrag = string.Empty;
                    inventarBewegung.NAfa = inventarenwicklung.Afa_Zugang;
                    // Every parsed line adds a movement, whatever its depreciation.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception err)
                {
                    // Errors show only the exception text. There is no cancel option, so each
                    // remaining line is still tried.
                    MessageBox.Show(err.Message, "ANL Bewegung");
                }
            }
        }

        // Es sind keine Inventarstämme vorhanden aber Zugänge, daher muss der Inventarstamm mit den notwendigen
        // Gerüstsätzen befüllt werden.
        private void Anlagenbuchhaltung_Zugang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            for (int count = 1; count < listeOriginalAnlagenEntwicklung.Count; count++)
            {
                string[] fields;

                // Parameter
                var inventarBewegung = new InventarBewegung();

                // Prepare
                try
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    // Column 0 becomes the WgId unchanged, without leading-zero normalisation.
                    inventarBewegung.WgId = fields[0].Replace("\"", string.Empty);
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Beginn;

                    // Teilzugang (1610) muss im Sinne der nachgelesenen Bewegung auf 1300 gesetzt werden
                    inventarBewegung.BewegArtNr = "1300";
                    inventarBewegung.BewegArtText = "\"Teilzugang\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = "0";
                    // The amount is parsed with en-US and written back as text with ToString in
                    // the current culture, so 1234.5 reads "1234,5" under a German culture.
                    inventarBewegung.AhkBetrag = Convert.ToDouble(fields[7].Replace("\"", string.Empty), englishCulture).ToString();
                    inventarBewegung.NAfa = Convert.ToDouble(fields[12].Replace("\"", string.Empty), englishCulture);
                    long test = Convert.ToInt64(fields[2].Replace("\"", string.Empty));
                    // The account from column 2 is converted; a non-integer value makes Convert
                    // throw, and the line is only reported.
                    inventarBewegung.KontoNrNeu = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));

                    // wegen Nullen im Feld Kto_Nach_Vorzeichen
                    string[] konto_sachkonto;
                    var konto = inventarBewegung.KontoNrNeu;
                    konto_sachkonto = konto.ToString().Split('.');
                    if (konto_sachkonto.Length > 1)
                    {
                        inventarBewegung.KontoNrNeu = Convert.ToInt64(konto_sachkonto[0]);
                    }

                    // KontoNummernErweitern receives the general-ledger multiplier, not the
                    // personal-account one.
                    inventarBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarBewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

                    // siehe nur Zugänge die Mitte einen Wert =0 haben
                    if (Convert.ToDouble(fields[6].Replace("\"", string.Empty), englishCulture) == 0)
                    {
                        // Column 6 must be exactly 0, so a line with opening cost adds no movement
                        // and is not counted.
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        faktoren.Anzahl_Inventar_Zugang += 1;
                    }
                }
                catch (Exception err)
                {
                    // An error shows only the exception text, and the next line follows.
                    MessageBox.Show(err.Message);
                }
            }
        }

        // ist bereits im Vorjahr erfasst werden, kommt aber nicht im Anlagenspiegel vor.
        // muß aufgesetzt werden, ansonsten erkennt er SW keine Abgänge
        private void Anlagenbuchhaltung_Abgang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            for (int count = 1; count < listeOriginalAnlagenEntwicklung.Count; count++)
            {
                string[] fields;

                // Parameter
                var wirtschaftsgut = new Wirtschaftsgut();
                var inventarenwicklung = new Inventarentwicklung();
                var inventarBewegung = new InventarBewegung();

                // Prepare
                try
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    wirtschaftsgut.Buchungskreis = Convert.ToInt32(0);
                    wirtschaftsgut.WgId = fields[0].Replace("\"", string.Empty);
                    wirtschaftsgut.Inventarnummer = fields[0].Replace("\"", string.Empty);
                    wirtschaftsgut.InventarBezeichnung = fields[1].Replace("\"", string.Empty);
                    long test = Convert.ToInt64(fields[2].Replace("\"", string.Empty));
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));

                    // wegen Nullen im Feld Kto_Nach_Vorzeichen
                    string[] konto_sachkonto;
                    var konto = wirtschaftsgut.FibuKonto;
                    konto_sachkonto = konto.ToString().Split('.');
                    if (konto_sachkonto.Length > 1)
                    {
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(konto_sachkonto[0]);
                    }

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                    // The acquisition date is built from the ddMMyy text in column 3, with the
                    // same two-digit-year rule as in Anlagenbuchhaltung_BewegungNeu.
                    var tag = fields[3].Replace("\"", string.Empty).Substring(0, 2);
                    var monat = fields[3].Replace("\"", string.Empty).Substring(2, 2);
                    var jahr = fields[3].Replace("\"", string.Empty).Substring(4, 2);
                    if (Convert.ToInt64(jahr) > Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2)))
                    {
                        // 20. Jahrhundert
                        wirtschaftsgut.AKHKDatum = tag + "." + monat + "." + "19" + jahr;
                    }
                    else
                    {
                        // 21. Jahrhundert
                        wirtschaftsgut.AKHKDatum = tag + "." + monat + "." + "20" + jahr;
                    }

                    // Die Frage ist hier welcher Stand  Anfangsbestand, Zugänge oder Abgänge des Wirtschaftsjahres
                    // In der Regel ist dies mit "Stand" gelegt
                    wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(fields[6].Replace("\"", string.Empty), englishCulture);
                    double akhkmitte = Convert.ToDouble(fields[7].Replace("\"", string.Empty), englishCulture);
                    double akhkabgang = Convert.ToDouble(fields[8].Replace("\"", string.Empty), englishCulture);
                    double akhkbeginn = Convert.ToDouble(fields[5].Replace("\"", string.Empty), englishCulture);
                    double afaabgang = Convert.ToDouble(fields[15].Replace("\"", string.Empty), englishCulture);
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(fields[16].Replace("\"", string.Empty), englishCulture);
                    double afazugang = Convert.ToDouble(fields[11].Replace("\"", string.Empty), englishCulture);
                    // This pass reads the accumulated depreciation from column 13, while the other
                    // development-file passes read column 12.
                    wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(fields[13].Replace("\"", string.Empty), englishCulture);
                    wirtschaftsgut.NAfaVj = Math.Round(wirtschaftsgut.NAfaWjEnd - afazugang, 2);
                    // A negative result is replaced by column 5 plus this year's depreciation, so
                    // the value carried forward is never negative.
                    if (wirtschaftsgut.NAfaVj < 0)
                    {
                        wirtschaftsgut.NAfaVj = Math.Round(akhkbeginn + afazugang, 2);
                    }

                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = fields[0].Replace("\"", string.Empty);
                    inventarBewegung.BewegKey = "1";
                    // The disposal is dated at fiscal-year end, not with a date from the file.
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = "4100";
                    inventarBewegung.BewegArtText = "\"Vollabgang\"";
                    inventarBewegung.IntNrBeweg = "1";
                    // KzIntExt is "i" here, unlike the "e" in AnlagenbuchhaltungAbgang.
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = "0";
                    inventarBewegung.AhkBetrag = Convert.ToDouble(fields[7].Replace("\"", string.Empty), englishCulture).ToString();
                    inventarBewegung.NAfa = Convert.ToDouble(fields[13].Replace("\"", string.Empty), englishCulture);
                    inventarBewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarBewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;

                    // nur Abgänge mit einem Wert ungleich 0
                    if (akhkabgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        faktoren.Anzahl_Inventar_Abgang += 1;
                    }
                }
                catch (Exception err)
                {
                    MessageBox.Show(err.Message);
                }
            }
        }

        // Allgemein zur Deckung der SV AfA
        // Erstellung der Summensätze ( muss wegen Fehlermeldungen im Code separat erstellt werden)
        private void Anlagenbuchhaltung_Bewegung_Summe(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmenAlt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            var englishCulture = CultureInfo.CreateSpecificCulture("en-US");
            for (int count = 1; count < listeOriginalAnlagenEntwicklung.Count; count++)
            {
                string[] fields;

                // Parameter
                var inventarBewegung = new InventarBewegung();

                // Prepare
                try
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[count]);
                    FileIO.TextFieldParser parser = new FileIO.TextFieldParser(sr);
                    parser.Delimiters = new[] { ";" };
                    parser.TextFieldType = FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try
                {
                    // Werte für Inventarstamm-Felder, die mit fixen Werten eingebaut werden
                    inventarBewegung.Buchungskreis = Convert.ToInt32(0);
                    inventarBewegung.WgId = fields[0].Replace("\"", string.Empty);
                    inventarBewegung.BewegKey = "1";
                    // The total is dated at fiscal-year start, while
                    // AnlagenbuchhaltungBewegungSumme dates its totals at fiscal-year end.
                    inventarBewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung.BewegArtNr = "8000";
                    inventarBewegung.BewegArtText = "\"Summe\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    // The total takes book value from column 5, cost from column 6 and
                    // depreciation from column 12.
                    inventarBewegung.StWert = Convert.ToDouble(fields[5].Replace("\"", string.Empty), englishCulture).ToString();
                    inventarBewegung.AhkBetrag = Convert.ToDouble(fields[6].Replace("\"", string.Empty), englishCulture).ToString();
                    inventarBewegung.NAfa = Convert.ToDouble(fields[12].Replace("\"", string.Empty), englishCulture);
                    long test = Convert.ToInt64(fields[2].Replace("\"", string.Empty));
                    inventarBewegung.KontoNrNeu = Convert.ToInt64(kontenrahmenAlt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));

                    // wegen Nullen im Feld Kto_Nach_Vorzeichen
                    string[] konto_sachkonto;
                    var konto = inventarBewegung.KontoNrNeu;
                    konto_sachkonto = konto.ToString().Split('.');
                    if (konto_sachkonto.Length > 1)
                    {
                        inventarBewegung.KontoNrNeu = Convert.ToInt64(konto_sachkonto[0]);
                    }

                    // Unlike the passes that build master records, this account is extended with
                    // KontoNummernErweitern and the general-ledger multiplier.
                    inventarBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarBewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                    // Every line that parses adds a total, with no check on its amounts.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception err)
                {
                    MessageBox.Show(err.Message);
                }
            }
        }

        #endregion Data Import
    }
}
