/*
 * Turns an exported accounting data set, a folder of comma-separated tables described by an
 * index.xml, into the client, account, posting, balance and open-item lists of
 * ThirdPartyProvidersImport. CanConvert checks a file set for the four required tables.
 * MandantenstammAusWirtschaftsjahr derives the client record and the account-number lengths before
 * any import runs. DatenEinlesen then parses salden.csv into SaldenlisteDiamant, maps column names
 * to positions from index.xml, and calls the readers in a fixed order: Verdichtungskonten fills
 * Dict_Verdichtung, Konten reads it and fills Dict_Beschriftungen, and the balance and open-item
 * readers read those labels. No instance field is ever cleared, so a second import on the same
 * instance adds to the first.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using Microsoft.VisualBasic.FileIO;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Windows.Forms;
    using System.Xml;
    using TelroVo.Toolbox.Common.Ausgabe;
    using TelroVo.Toolbox.Common.Parameter;
    public class Diamant : IThirdPartyProvider
    {
        /// <summary>
        /// Rows of buchungen_ohne_kore.csv as split by Faktoren.PrepareData, held after the first
        /// GetBuchungen call. Verdichtungskonten and Buchungen both read this one list, so the
        /// postings file is parsed only once per instance, and nothing ever resets it.
        /// </summary>
        private List<string[]> listeBuchungen;
        /// <summary>
        /// Every usable row of salden.csv, one entry per account and period, filled by
        /// DatenEinlesen and sorted there by account number. Buchungen_Saldenliste and Saldenliste
        /// group it by Konto, so it has to be loaded before either runs; DatenEinlesen ensures this
        /// because its file loop finishes before those calls.
        /// </summary>
        private List<TempSaldenliste> SaldenlisteDiamant = new List<TempSaldenliste>();

        // ANMERKUNG: Verdichtungskonten sind in den Saldenlisten nicht  enthalten.
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// New account number to short label, filled by Konten for general ledger, debtor and
        /// creditor accounts. Saldenliste and OffenePosten read it to label balances and open
        /// items, so Konten must run before them; when two rows give the same number, the first
        /// label stays.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// From here down to NameDerKlasse the members are interface properties: the
        /// expression-bodied ones always return the constant shown, while Automatically,
        /// Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding have setters a caller can
        /// change.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => true;
        public bool Steuerschluessel_Verwaltung => false;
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
        public bool chk_OpListen_Enabled => true;
        public bool chk_OpListen_Checked => true;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => true;
        public bool chk_SaldenListen_Checked => true;
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => false;
        public bool skipKonten_Standard => false;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// Object.ToString returns the full type name including the namespace; callers cut it at
        /// the last dot to get the bare class name, which is stored as Provider and passed to the
        /// error reports.
        /// </summary>
        public string NameDerKlasse => ToString();
        /// <summary>
        /// Code page 1252 encoding used for every CSV read in this class: GetBuchungen, Konten,
        /// OffenePosten, the salden.csv read in DatenEinlesen and the kontenstamm.csv scan in
        /// MandantenstammAusWirtschaftsjahr. Setting another encoding before an import changes how
        /// every non-ASCII character in names, labels and posting texts is read.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        /// <summary>
        /// Returns true only when the given paths include all four of kontenstamm.csv,
        /// buchungen_ohne_kore.csv, salden.csv and index.xml. Only the file name counts and it is
        /// lowercased before comparing, so folders and letter case don't matter, and
        /// offene_posten.csv is optional. Example: Kontenstamm.CSV, buchungen_ohne_kore.csv and
        /// salden.csv without an index.xml give false. Duplicates and extra files are harmless, and
        /// an empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var TablesWithHeaders = false;
            var strKontenplan = "kontenstamm.csv";
            var strBuchungen = "buchungen_ohne_kore.csv";
            var strSalden = "salden.csv";
            var strIndex = "index.xml";
            var boolKontenplan = false;
            var boolBuchungen = false;
            var boolSalden = false;
            var boolIndex = false;
            foreach (string FremdanbieterInfo in FremdanbieterInfos)
            {
                // FileInfo is used only to take the name part of the path; the file does not have
                // to exist for this check.
                var di = new FileInfo(FremdanbieterInfo);
                if (di.Name.ToLower().Equals(strBuchungen))
                {
                    boolBuchungen = true;
                }

                if (di.Name.ToLower().Equals(strKontenplan))
                {
                    boolKontenplan = true;
                }

                if (di.Name.ToLower().Equals(strSalden))
                {
                    boolSalden = true;
                }

                if (di.Name.ToLower().Equals(strIndex))
                {
                    boolIndex = true;
                }
            }

            // All four flags must have been set by at least one entry; any single missing table
            // leaves the result false.
            if (boolBuchungen && boolKontenplan && boolSalden && boolIndex)
            {
                TablesWithHeaders = true;
            }

            return TablesWithHeaders;
        }

        /// <summary>
        /// Provider names this class answers to; SetControls compares the requested name against
        /// this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Diamant", "Candis" };
        }

        /// <summary>
        /// Returns true when ProviderName equals one of the names from EmbeddedProvider. The
        /// comparison is ordinal and case-sensitive, so "Candis" matches while "candis" or a name
        /// with surrounding spaces does not; a null name matches nothing.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var Erkannt = false;

            foreach (var Provider in EmbeddedProvider())
            {
                if (Provider == ProviderName)
                {
                    Erkannt = true;
                    break;
                }
            }

            return Erkannt;
        }

        /// <summary>
        /// Parses the postings file on first use and serves the cached rows afterwards. The path is
        /// used only on that first call: later calls return the same list whatever path they pass,
        /// so Verdichtungskonten and Buchungen work on identical rows.
        /// </summary>
        private List<string[]> GetBuchungen(string path)
        {
            if (this.listeBuchungen == null)
            {
                this.listeBuchungen = Faktoren.PrepareData(path, new string[] { "," }, this.encoding);
            }

            return this.listeBuchungen;
        }

        /// <summary>
        /// Builds one Mandantenstamm for the export under PathZeitraum and returns it in a
        /// one-element list. In manual mode Analyse first checks the folder layout and sets
        /// MS.Result; otherwise the result starts true. On success the method reads name, place and
        /// year from index.xml, the seven reference account numbers from kontenstamm.csv and the
        /// person-account lengths. A second kontenstamm.csv anywhere in the tree, or a failed
        /// length check, returns early with an empty Mandantennummer.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var analyse = new Analyse();
            var liste = new List<Mandantenstamm>();
            FileInfo fileinfo;

            // MS is the single record that every step below fills; each return path adds this same
            // object to liste.
            var MS = new Mandantenstamm();
            // Only the exact lowercase text "manuell" triggers the folder check; any other value,
            // null included, skips it.
            if (ErkennungArt == "manuell")
            {
                /// Ordnerstruktur prüfen.
                /// Mandant, Jahr, Daten
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, MS);
            }
            else
            {
                // Without the manual check the record counts as valid and the method goes straight
                // to reading the files.
                MS.Result = true;
            }

            if (!MS.Result)
            {
                // A failed check returns at once only when Analyse's error result reads "OK"; any
                // other result falls through to the dtb_mandant2.csv lookup at the end and the
                // record is returned as it stands.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    /// Liste bei leeren Mandanten.
                    MS.Mandantennummer = string.Empty;
                    liste.Add(MS);
                    return liste;
                }
            }
            else
            {
                var files = new List<string>();
                files = Directory.EnumerateFiles(PathZeitraum, "kontenstamm.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // The code below reads a single chart of accounts, so two or more kontenstamm.csv
                // files anywhere below the folder stop here through Error_AnzahlJahre_Result with
                // the file count and the short class name, and the record goes back with Result
                // false.
                if (files.Count > 1)
                {
                    _ = MS.Error_AnzahlJahre_Result(files.Count, NameDerKlasse.Split('.').Last());
                    files.Clear();
                    MS.Mandantennummer = string.Empty;
                    MS.Result = false;
                    liste.Add(MS);
                    return liste;
                }
                else
                {
                    try
                    {
                        // Every index.xml below the folder is read; each one overwrites the same
                        // fields of MS, so with several files the last one enumerated wins.
                        var strIndexfiles = Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories);
                        foreach (var name in strIndexfiles)
                        {
                            fileinfo = new FileInfo(name);

                            var listDateityp = new List<string>();
                            var XmlDoc = new XmlDocument();
                            // With no resolver set, XmlDocument fetches no external DTD or entity
                            // while loading the index.
                            XmlDoc.XmlResolver = null;
                            XmlDoc.Load(fileinfo.FullName);
                            var xnList = XmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");

                            for (var i = 0; i < xnList.Count; i++)
                            {
                                // InnerXml keeps the child tags and escaped entities. Removing
                                // every slash turns each closing tag into a copy of its opening
                                // tag, so <Name>A</Name><Location>B</Location><Comment>C</Comment>
                                // becomes <Name>A<Name><Location>B<Location><Comment>C<Comment>.
                                // Slashes inside the values disappear as well.
                                listDateityp.Add(xnList[i].InnerXml.Replace("/", ""));
                            }

                            for (var x = 0; x < listDateityp.Count; x++)
                            {
                                var strSplitInner = new string[] { "<Name>", "<Location>", "<Comment>" };
                                // Splitting on the three opening tags yields "", A, "", B, "", C,
                                // "", so index 1 is the name, 3 the location and 5 the comment.
                                // This only holds when Name, Location and Comment are the first
                                // three children in that order; otherwise the indexes pick other
                                // text or throw, and the catch below reports it.
                                var strStr_1 = listDateityp[x].Split(strSplitInner, StringSplitOptions.None);
                                // InnerXml leaves an ampersand escaped as &amp;, which is replaced
                                // by the word und here so the name carries no entity text.
                                var Name1 = strStr_1[1].Replace("&amp;", "und");
                                var Ort = strStr_1[3];
                                MS.Name1 = Name1;
                                MS.Kurzbezeichnung = Name1;
                                MS.Ort = Ort;
                                // PathOriginalFibu is the folder holding this index.xml, not
                                // PathZeitraum itself.
                                MS.PathOriginalFibu = fileinfo.DirectoryName;
                                MS.Provider = NameDerKlasse.Split('.').Last();
                                // The year is the fourth space-separated word of the comment with
                                // colons removed; a comment whose fourth word is 2021: gives Jahr
                                // 2021. A comment with fewer than four words throws
                                // IndexOutOfRangeException, which the catch below shows as a
                                // message.
                                var strDatumMonat = strStr_1[5].Split(' ');
                                MS.Jahr = strDatumMonat[3].Replace(":", string.Empty);
                                // A year containing an underscore is cleared and leaves the
                                // fiscal-year fields unset; any other text gives a calendar fiscal
                                // year, for example Jahr 2021 gives WjBeginn 01.01.2021 and WjEnde
                                // 31.12.2021. The text is not checked to be numeric.
                                if (!MS.Jahr.Contains("_"))
                                {
                                    MS.WjBeginnTag = "01";
                                    MS.WjBeginnMonat = "01";
                                    MS.WjBeginnJahr = MS.Jahr;
                                    MS.WjBeginn = MS.WjBeginnTag + "." + MS.WjBeginnMonat + "." + MS.WjBeginnJahr;
                                    MS.WjEndeTag = "31";
                                    MS.WjEndeMonat = "12";
                                    MS.WjEndeJahr = MS.Jahr;
                                    MS.WjEnde = MS.WjEndeTag + "." + MS.WjEndeMonat + "." + MS.WjEndeJahr;
                                }
                                else
                                {
                                    MS.Jahr = string.Empty;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors while reading index.xml only show a message; the method continues
                        // with whatever fields were set before the failure.
                        _ = MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }

                // Second pass over kontenstamm.csv: first the numbers of seven reference accounts
                // are found by their labels, then the lengths of person-account numbers are
                // collected. Any exception inside this block is caught below without a message,
                // leaving MS with the values set up to that point.
                try
                {

                    var file = new List<string>();
                    var SaldenVorhanden = new List<string>();

                    var PersKonLaenge = new List<int>();
                    var KreditorenallePersKonLaengen = new List<int>();
                    var DebitorenallePersKonLaengen = new List<int>();

                    file = Directory.EnumerateFiles(PathZeitraum, "kontenstamm.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (file.Count > 0)
                    {
                        // Column positions used by the scans: 1 holds the account number, 2 the
                        // class letter and 3 the label. Lines are split on every comma, so the
                        // positions only line up while no earlier field holds a comma inside
                        // quotes.
                        var intwert = 3;
                        var intKontenspalte = 1;
                        string strSkrBank = string.Empty;
                        string strSkrDeb = string.Empty;
                        string strSkrSvdeb = string.Empty;
                        string strSkrKasse = string.Empty;
                        string strSkrEdv = string.Empty;
                        string strSkrSaldenvor = string.Empty;
                        string strSkrSvk = string.Empty;

                        // file[0] is the only match, since more than one kontenstamm.csv has
                        // already returned above.
                        SaldenVorhanden = File.ReadAllLines(file[0], this.encoding).ToList();
                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            // Each of the seven loops takes the first general ledger row (class s)
                            // whose unquoted, lowercased label starts with its search text, and
                            // stops there. The number goes through Int64 to drop leading zeros, so
                            // "0001800" gives "1800"; a matching label with a non-integer number
                            // throws and ends the block. No match leaves that string empty.
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                strSkrBank = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrBank = Convert.ToString(Convert.ToInt64(strSkrBank));
                                break;
                            }
                        }

                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                            {
                                strSkrDeb = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrDeb = Convert.ToString(Convert.ToInt64(strSkrDeb));
                                break;
                            }
                        }

                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                strSkrSvdeb = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrSvdeb = Convert.ToString(Convert.ToInt64(strSkrSvdeb));
                                break;
                            }
                        }

                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                strSkrKasse = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrKasse = Convert.ToString(Convert.ToInt64(strSkrKasse));
                                break;
                            }
                        }

                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                strSkrEdv = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrEdv = Convert.ToString(Convert.ToInt64(strSkrEdv));
                                break;
                            }
                        }

                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                            {
                                strSkrSaldenvor = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrSaldenvor = Convert.ToString(Convert.ToInt64(strSkrSaldenvor));
                                break;
                            }
                        }

                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() == "s" & SaldenVorhanden[i].Split(',').ElementAt(intwert).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                            {
                                strSkrSvk = SaldenVorhanden[i].Split(',').ElementAt(intKontenspalte).Replace("\"", string.Empty);
                                strSkrSvk = Convert.ToString(Convert.ToInt64(strSkrSvk));
                                break;
                            }
                        }

                        // The seven numbers, each empty where no label matched, go to SkrParameter
                        // together with MS; when MS.LaengeSachkonten is filled afterwards, the
                        // general ledger length is marked as "ermittelt".
                        MS.SkrParameter(MS, strSkrBank, strSkrDeb, strSkrSvdeb, strSkrKasse, strSkrEdv, strSkrSaldenvor, strSkrSvk);
                        if (!string.IsNullOrEmpty(MS.LaengeSachkonten))
                        {
                            MS.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    // SaldenVorhanden is only filled when a kontenstamm.csv exists, so without one
                    // the whole length pass is skipped.
                    if (SaldenVorhanden.Count > 0)
                    {
                        for (var i = 0; i < SaldenVorhanden.Count; i++)
                        {
                            // Every row whose class is not s counts as a person account here:
                            // class d feeds the debtor list, any other class the creditor list,
                            // and all of them feed PersKonLaenge.
                            if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower() != "s")
                            {
                                var strKontennummer = SaldenVorhanden[i].Split(',').ElementAt(1).Replace("\"", string.Empty);
                                // A numeric number is normalised through double first, so
                                // "0010001" becomes "10001" and counts with length 5; non-numeric
                                // text is measured as it stands.
                                if (double.TryParse(strKontennummer, out _))
                                {
                                    strKontennummer = Convert.ToDouble(strKontennummer).ToString();
                                }

                                if (SaldenVorhanden[i].Split(',').ElementAt(2).Replace("\"", string.Empty).ToLower().Equals("d"))
                                {
                                    DebitorenallePersKonLaengen.Add(strKontennummer.Length);
                                }
                                else
                                {
                                    KreditorenallePersKonLaengen.Add(strKontennummer.Length);
                                }

                                PersKonLaenge.Add(strKontennummer.Length);
                            }
                        }

                        // Personen_Laengen receives all three length lists; if it leaves MS.Result
                        // false, the record is returned with an empty Mandantennummer and the
                        // dtb_mandant2.csv step is skipped.
                        MS.Personen_Laengen(MS, DebitorenallePersKonLaengen, KreditorenallePersKonLaengen, PersKonLaenge);
                        if (!MS.Result)
                        {
                            MS.Mandantennummer = string.Empty;
                            liste.Add(MS);
                            return liste;
                        }

                        // A filled LaengePersonenkonten is marked "ermittelt", in the same way as
                        // the general ledger length above.
                        if (!string.IsNullOrEmpty(MS.LaengePersonenkonten))
                        {
                            MS.Art_Laenge_Personenkonten = "ermittelt";
                        }
                    }

                    PersKonLaenge.Clear();
                    SaldenVorhanden.Clear();
                    file.Clear();
                }
                catch (Exception)
                {
                }
            }

            var list = new List<string>();
            // Reached by every path that did not return earlier, including a failed manual check
            // whose error result was not OK. If any dtb_mandant2.csv exists below the folder, the
            // full list of matches goes to MandantenstammGespeichert before MS is returned.
            list = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (list.Count > 0)
            {
                MS.MandantenstammGespeichert(MS, list);
            }

            liste.Add(MS);
            return liste;
        }

        /// <summary>
        /// Imports one export folder into thirdPartyProvidersImport. The first pass walks every
        /// .csv below Path_Import and remembers a table's path only when its option is checked;
        /// salden.csv is parsed right away. The readers then run in an order that matters: the
        /// column maps first, Verdichtungskonten before Konten because Konten reads
        /// Dict_Verdichtung, and Konten before Saldenliste and OffenePosten because they read
        /// Dict_Beschriftungen.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            /// Importdateien.
            /// Strings.
            var Datei_Kontenplan = string.Empty;
            var Datei_Buchungen = string.Empty;
            var Datei_Saldenliste = string.Empty;
            var Datei_OffenePosten = string.Empty;

            FileInfo fi;

            /// Importdateien
            /// Kontenplan, Buchungen, Salden, OP-Liste
            foreach (var name in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                fi = new FileInfo(name);

                // Names are compared in lowercase. When the same table name occurs in several
                // subfolders, the last one enumerated sets the path, but every salden.csv found is
                // parsed and appended to SaldenlisteDiamant.
                var ImportDatei = fi.Name.ToLower();
                if (ImportDatei.Equals("kontenstamm.csv"))
                {
                    // The chart of accounts is kept when any of the general ledger, debtor or
                    // creditor options is set, because Konten produces all three kinds from one
                    // file.
                    if (faktoren.Chk_Sachkonten == true || faktoren.Chk_Debitoren == true || faktoren.Chk_Kreditoren == true)
                    {
                        Datei_Kontenplan = fi.FullName;
                    }
                }
                else if (ImportDatei.Equals("buchungen_ohne_kore.csv"))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        Datei_Buchungen = fi.FullName;
                    }
                }
                else if (ImportDatei.Equals("salden.csv"))
                {
                    if (faktoren.Chk_Saldenlisten == true)
                    {
                        Datei_Saldenliste = fi.FullName;
                        var prepareData = new List<string>();
                        // The whole file is read with the class encoding, and each line is then
                        // parsed on its own with a fresh TextFieldParser, so a quoted field cannot
                        // span two lines.
                        prepareData = File.ReadAllLines(Datei_Saldenliste, this.encoding).ToList();
                        // Import Salden
                        var SaldeZeile = new TempSaldenliste();
                        string[] fields;
                        for (var z = 0; z < prepareData.Count; z++)
                        {
                            try
                            {
                                var reader = new StringReader(prepareData[z]);
                                // The first attempt honours quoted fields, so a comma inside
                                // quotes stays in its field. A line with unbalanced quotes makes
                                // ReadFields throw MalformedLineException; the catch then parses
                                // the same line again with quote handling off, keeping the quote
                                // marks, which the later Replace calls strip.
                                var parser = new TextFieldParser(reader)
                                {
                                    Delimiters = new string[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };
                                fields = parser.ReadFields();
                                parser.Dispose();
                                reader.Dispose();
                                reader = null;
                            }
                            catch (Exception)
                            {
                                // Bei Stringerror.
                                var reader = new StringReader(prepareData[z]);
                                var parser = new TextFieldParser(reader)
                                {
                                    Delimiters = new string[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };
                                fields = parser.ReadFields();
                                parser.Dispose();
                                reader.Dispose();
                                reader = null;
                            }

                            try
                            {
                                if (faktoren.Chk_Saldenlisten == true)
                                {
                                    // Line aus Import in Feldern zerlegen
                                    SaldeZeile = new TempSaldenliste();
                                    var kontoDouble = 0.00;
                                    // Rows whose account column is not numeric, such as a header
                                    // row, are dropped here. Konto is stored as a double, so
                                    // "0001200" and "1200" become the same account and later fall
                                    // into one group.
                                    if (!double.TryParse(fields[1].Replace("\"", ""), out kontoDouble))
                                    {
                                        continue;
                                    }

                                    SaldeZeile.Konto = Convert.ToDouble(fields[1].Replace("\"", ""));
                                    SaldeZeile.Periode = fields[7].Replace("\"", "");

                                    // Monat extrahieren und numerisch
                                    var mon = fields[7].Replace("\"", "").Split('.');
                                    // Column 7 holds the period as period.year: "03.2021" gives
                                    // PeriodePeriode 3 and Jahr 2021, and "00.2021" gives period
                                    // 0, the opening balance. A non-numeric period part yields 0,
                                    // while a value without a dot throws when the year is read and
                                    // is reported by the catch below.
                                    var i = 0;
                                    _ = int.TryParse(mon[0], out i);
                                    SaldeZeile.PeriodePeriode = i;

                                    // restliche Felder einsammeln
                                    SaldeZeile.Whrung = fields[8].Replace("\"", "");
                                    // Columns 8 and 3 are taken as they stand, quotes removed;
                                    // neither is checked here.
                                    SaldeZeile.Kontotyp = fields[3].Replace("\"", "");

                                    // Jahr ohne Punkt
                                    SaldeZeile.Jahr = Convert.ToInt32(mon[1]);

                                    // Betrag - für Buchungsbelege. Ermittlung über Saldendifferenzen
                                    if (fields[9].Replace("\"", "").Contains("-"))
                                    {
                                        // A minus anywhere in the text marks a negative amount:
                                        // all minus signs are removed, the rest is parsed with the
                                        // current culture's number format and negated, so "-150"
                                        // gives -150 and "150" gives 150. Column 10 below follows
                                        // the same rule.
                                        SaldeZeile.SollEw = Convert.ToDouble(fields[9].Replace("\"", "").Replace("-", string.Empty)) * -1;
                                    }
                                    else
                                    {
                                        SaldeZeile.SollEw = Convert.ToDouble(fields[9].Replace("\"", ""));
                                    }

                                    if (fields[10].Replace("\"", "").Contains("-"))
                                    {
                                        SaldeZeile.HabenEw = Convert.ToDouble(fields[10].Replace("\"", "").Replace("-", string.Empty)) * -1;
                                    }
                                    else
                                    {
                                        SaldeZeile.HabenEw = Convert.ToDouble(fields[10].Replace("\"", ""));
                                    }

                                    // Only rows that passed every conversion above reach the list;
                                    // the list is sorted by account number once the file is done.
                                    SaldenlisteDiamant.Add(SaldeZeile);
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failed conversion shows its message and drops only that row,
                                // so a file with many bad rows raises one dialog per row.
                                _ = MessageBox.Show(ex.Message);
                            }
                        }

                        // sortieren der Saldenzeilen nach Kontonummer aufsteigend
                        SaldenlisteDiamant = SaldenlisteDiamant.OrderBy(k => Convert.ToInt64(k.Konto)).ToList();
                    }
                }
                else if (ImportDatei.Equals("offene_posten.csv"))
                {
                    // Open items are read only when the open-item option is set; unlike the other
                    // three tables, CanConvert does not require this file.
                    if (faktoren.Chk_OpListen == true)
                    {
                        Datei_OffenePosten = fi.FullName;
                    }
                }
            }

            ///
            /// Inhalte zuordnen bis Importformat Anpassung für die Mandantenstammdatei statt findet.
            /// 

            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            /// Verdichtungskonten.
            if (!string.IsNullOrEmpty(Datei_Buchungen))
            {
                // Runs before Konten so that Dict_Verdichtung and the skip accounts exist when
                // accounts and postings are converted; when the postings option is off no path was
                // kept and this step is skipped.
                Verdichtungskonten(Datei_Buchungen, faktoren, kontenrahmen_Alt);
            }

            if (!string.IsNullOrEmpty(Datei_Kontenplan))
            {
                // Konten fills the master lists and Dict_Beschriftungen, which Saldenliste and
                // OffenePosten later read for labels.
                Konten(Datei_Kontenplan, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Aufbereitung_Buchungssatz picks the posting source: 0 converts each row of
            // buchungen_ohne_kore.csv, 1 derives postings from the monthly balances in salden.csv,
            // and any other value creates no postings. Saldenliste checks the same value and
            // writes its own opening-balance postings only in mode 0, because in mode 1
            // Buchungen_Saldenliste already posts the opening balance.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(Datei_Buchungen))
                {
                    Buchungen(Datei_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(Datei_Saldenliste))
                {
                    Buchungen_Saldenliste(Datei_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            if (!string.IsNullOrEmpty(Datei_Saldenliste))
            {
                // The balance list runs whenever salden.csv was kept, whatever the posting mode;
                // without it only a stop message is shown and the open items are still read
                // afterwards.
                Saldenliste(Datei_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                _ = MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }

            if (!string.IsNullOrEmpty(Datei_OffenePosten))
            {
                OffenePosten(Datei_OffenePosten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Builds the four column-name-to-position maps from index.xml. The maps are replaced with
        /// empty ones first, so a missing or unreadable index leaves them empty and the readers
        /// find no columns. The index is looked for only in the folder holding the first
        /// buchungen_ohne_kore.csv found; without such a file nothing further happens.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            /// Texte von 0.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();

            string strIndex = "index.xml";
            var prepareData = new List<string>();
            prepareData = Directory.EnumerateFiles(faktoren.Path_Import, "buchungen_ohne_kore.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (prepareData.Count > 0)
            {
                var dir = new DirectoryInfo(prepareData.First());
                // The file path is wrapped in a DirectoryInfo only to reach its Parent, the folder
                // holding buchungen_ohne_kore.csv, which is where index.xml must sit.
                dir = dir.Parent;
                if (File.Exists(Path.Combine(dir.FullName, strIndex)))
                {
                    // XmlDocument laden.
                    var xd = new XmlDocument();
                    xd.XmlResolver = null;
                    try
                    {
                        xd.Load(Path.Combine(dir.FullName, strIndex));

                        XmlNode VariableLength;
                        // //Media//Table selects every Table element below any Media element. Each
                        // table is matched to one of the four CSV names by a lowercase substring
                        // test on its URL text, so a URL that merely contains the name also
                        // matches.
                        foreach (XmlNode node in (xd.DocumentElement).SelectNodes("//Media//Table"))
                        {
                            // Kontenplan
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontenstamm.csv"))
                            {
                                VariableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Kopf des Diamant Kontenplans wird einkopiert.
                                    int i = 0;
                                    // Each child of VariableLength that has a Name element becomes
                                    // one column, numbered in document order from 0. A child
                                    // without Name makes SelectSingleNode return null, the
                                    // InnerText access throws, and the child is skipped without
                                    // taking a position. A repeated name keeps its first position
                                    // and takes none either, so names A, B, A, C map to A=0, B=1,
                                    // C=2.
                                    foreach (XmlNode field in VariableLength.ChildNodes)
                                    {
                                        var dFeld = new Datenfeld();
                                        try
                                        {
                                            dFeld.Feld = field.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(dFeld.Feld)) { thirdPartyProvidersImport.Dict_Kontenplan.Add(dFeld.Feld, i); i++; }
                                    }
                                }
                                catch (Exception)
                                {
                                    // An exception outside the per-field try, such as a Table
                                    // without a VariableLength element, abandons this table and
                                    // moves on to the next Table node.
                                    continue;
                                }
                            }

                            // Salden
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("salden.csv"))
                            {
                                // Same scheme for salden.csv; no method of this class reads
                                // Dict_Saldenliste, since DatenEinlesen reads the balance rows by
                                // fixed positions.
                                VariableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Kopf des Diamant Saldenlisten-Zeilenformat wird einkopiert.
                                    int i = 0;
                                    foreach (XmlNode field in VariableLength.ChildNodes)
                                    {
                                        var dFeld = new Datenfeld();
                                        try
                                        {
                                            dFeld.Feld = field.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        // Falls es ein technisches Problem geben sollte, und im Kopf mehrere gleiche Felder vorhanden sind, wird nur das erste eingetragen.
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(dFeld.Feld)) { thirdPartyProvidersImport.Dict_Saldenliste.Add(dFeld.Feld, i); i++; }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Buchungszeilen
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungen_ohne_kore.csv"))
                            {
                                // Same scheme for buchungen_ohne_kore.csv; Buchungen looks up its
                                // columns by these names, while Verdichtungskonten uses fixed
                                // positions 1, 19 and 21 regardless of this map.
                                VariableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Kopf des Diamant Buchungen-Zeilenformat wird einkopiert.
                                    int i = 0;
                                    foreach (XmlNode field in VariableLength.ChildNodes)
                                    {
                                        var dFeld = new Datenfeld();
                                        try
                                        {
                                            dFeld.Feld = field.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        // Falls es ein technisches Problem geben sollte, und im Kopf mehrere gleiche Felder vorhanden sind, wird nur das erste eingetragen.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(dFeld.Feld)) { thirdPartyProvidersImport.Dict_Buchungen.Add(dFeld.Feld, i); i++; }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // OP-Liste
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("offene_posten.csv"))
                            {
                                // Same scheme for offene_posten.csv; OffenePosten skips every row
                                // when this map has no Kontonummer entry.
                                VariableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Kopf des Diamant OP-Zeilenformat wird einkopiert.
                                    int i = 0;
                                    foreach (XmlNode field in VariableLength.ChildNodes)
                                    {
                                        var dFeld = new Datenfeld();
                                        try
                                        {
                                            dFeld.Feld = field.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        // Falls es ein technisches Problem geben sollte, und im Kopf mehrere gleiche Felder vorhanden sind, wird nur das erste eingetragen.
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(dFeld.Feld)) { thirdPartyProvidersImport.Dict_Offeneposten.Add(dFeld.Feld, i); i++; }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A load or parse failure of index.xml, or a Table without a URL element,
                        // ends the whole scan here with a stop message; maps filled before the
                        // failure keep their entries and DatenEinlesen still goes on.
                        _ = MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
                else
                {
                    // Without index.xml next to the postings file only this message is shown; the
                    // maps stay empty and DatenEinlesen still calls all the readers.
                    _ = MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);

                }

                prepareData.Clear();
            }
        }
        /// <summary>
        /// Keine Verdichtungskonten in der Saldenliste
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // Scans the cached postings for pairs of a number longer than the general ledger
            // length (column 21) and the account in column 19 of the same row. Those pairs feed
            // Dict_Verdichtung, and the column-19 accounts go into dictSkipkonten, which is
            // cleared first so only this scan's accounts are in it. The columns are fixed
            // positions, not looked up in Dict_Buchungen.
            var prepareData = GetBuchungen(path);
            kontenrahmen_Alt.dictSkipkonten.Clear();

            try
            {
                /// neue Sortierung bei überschriebenen alten Kontonummern mit nomalen Kontonummern
                foreach (var grp2 in prepareData.GroupBy(s => s[1]))
                {
                    var intAltkontonummer = "0";
                    var Sachkontonummer = string.Empty;
                    foreach (var line in grp2)
                    {
                        // Quote marks and > are removed before measuring; with
                        // Alt_Skr_Laenge_Sachkonten 4, "10001" has length 5 and qualifies while
                        // "1400" does not. A row with fewer than 22 fields throws here, outside
                        // the inner try, so the outer catch shows one message and the whole scan
                        // ends.
                        if (Convert.ToInt64(line[21].Replace("\"", "").Replace(">", string.Empty).Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                        {
                            intAltkontonummer = line[21].Replace("\"", "").Replace(">", string.Empty);
                            Sachkontonummer = line[19].Replace("\"", "").Replace(">", string.Empty);
                        }
                    }

                    try
                    {
                        /// Verdichtungskonten
                        /// aus den Buchungen in das Dictionary.
                        if (Convert.ToInt64(intAltkontonummer) > 0 && Convert.ToInt64(Sachkontonummer) > 1399)
                        {
                            // The first column-19 account seen for an old number is kept; later
                            // groups with the same old number do not replace it.
                            if (!this.Dict_Verdichtung.ContainsKey(intAltkontonummer)) { this.Dict_Verdichtung.Add(intAltkontonummer, Sachkontonummer); }

                            // Verdichtungskonten mit Sachkontenbereich nicht importieren und auch nicht verarbeiten

                            /// nur die Konten (Sachkonten) aus den Buchungssätzen
                            /// übernommen, die nicht in den Saldenlisten enthalten sind. 
                            /// ANMERKUNG: Verdichtungskonten sind in den Saldenlisten nicht 
                            /// enthalten.
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Sachkontonummer)) { kontenrahmen_Alt.dictSkipkonten.Add(Sachkontonummer, 0); }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                _ = MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Converts each row of kontenstamm.csv into a general ledger account, debtor or creditor
        /// according to its class column. The old number is normalised, converted through
        /// kontenrahmen_Alt and, for person accounts, multiplied and range-checked against the new
        /// debtor or creditor bounds. Accepted accounts go to the master lists and their labels to
        /// Dict_Beschriftungen; refused ones go to the static hint lists. All lists are sorted by
        /// number at the end unless a dialog ended the method early.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var prepareData = Faktoren.PrepareData(path, new string[] { "," }, this.encoding);

            var count = 0;
            foreach (var line in prepareData)
            {
                // count is the 1-based row number that ErrorResult receives when a row fails.
                count++;
                var SSK = new Sachkonto();
                var USK = new Unterkonto();
                var PK = new Personenkonto();
                try
                {
                    // Each row starts one general ledger object, one sub-account object and one
                    // person-account object; only the ones matching the class are kept, and a
                    // person account copies its old number and labels from the general ledger
                    // object.
                    SSK.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    SSK.MANDANT = faktoren.Mandant_Nummer_Neu;

                    PK.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    PK.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Without a Kontonummer entry in the map the whole row body is skipped, so an
                    // empty map yields no accounts at all.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out var value))
                    {
                        SSK.AltKonto = line[value].Replace("\"", "");
                        // Going through double turns "0001200" into "1200", so the same account
                        // written with and without leading zeros converts the same way.
                        if (double.TryParse(SSK.AltKonto, out _))
                        {
                            SSK.AltKonto = Convert.ToDouble(SSK.AltKonto).ToString();
                        }

                        SSK.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(SSK.AltKonto, faktoren.KrWechselAktiv);

                        // A converted number that is not numeric is marked Abgelehnt and recorded
                        // in the hint list when no chart change is active; with KrWechselAktiv
                        // set, the row is dropped without a hint.
                        if (!double.TryParse(SSK.KONTO, out _))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                SSK.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(SSK);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bezeichnung", out value))
                        {
                            SSK.KURZBEZ = line[value].Replace("\"", "");
                            SSK.BEZEICHNUNG = line[value].Replace("\"", "");
                        }

                        // A converted number containing a dot splits into main account and
                        // sub-account: "1200.1" keeps KONTO 1200 and builds an Unterkonto with
                        // suffix 1 and the row's label. The main account's labels are then
                        // cleared, so the text is carried by the sub-account only.
                        var split = SSK.KONTO.Split('.');
                        if (split.Length >= 2)
                        {
                            SSK.KONTO = split[0];
                            _ = USK.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, split[1], SSK.BEZEICHNUNG, split[0]);
                            SSK.KURZBEZ = "";
                            SSK.BEZEICHNUNG = "";
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Klasse", out value))
                        {
                            SSK.TypKonto = line[value].Replace("\"", "");
                        }

                        // The class letter is compared case-insensitively; rows with a class other
                        // than s, d or k add nothing to any list.
                        if (SSK.TypKonto.ToLower() == "s")
                        {
                            SSK.TypKonto = "S";

                            SSK.Sachkonto_Nummern_Erweitern(SSK, faktoren);

                            // Old numbers equal to FordLL2 or VerbLL2 of the old chart get
                            // KONTENART 0 and SATZART KA; the comparison is by text, so it depends
                            // on AltKonto having been normalised above.
                            if (SSK.AltKonto == Convert.ToString(kontenrahmen_Alt.FordLL2) || SSK.AltKonto == Convert.ToString(kontenrahmen_Alt.VerbLL2))
                            {
                                SSK.KONTENART = "0";
                                SSK.SATZART = "KA";
                            }

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(SSK);
                            // The sub-account is added only when UnterkontoSachkontoErmitteln has
                            // set its SATZARTUKTO to UK.
                            if (USK.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(USK);
                            }

                            // The label stored under the number is KURZBEZ, which is empty when
                            // the row was split into a sub-account.
                            if (!this.Dict_Beschriftungen.ContainsKey(SSK.KONTO))
                            {
                                this.Dict_Beschriftungen.Add(SSK.KONTO, SSK.KURZBEZ);
                            }
                        }
                        else if (SSK.TypKonto.ToLower() == "d")
                        {
                            PK.AltKonto = SSK.AltKonto;
                            if (double.TryParse(PK.AltKonto, out _))
                            {
                                PK.AltKonto = Convert.ToDouble(PK.AltKonto).ToString();
                            }

                            // Example: a converted "10001" with Multiplikator_Personenkonten 10
                            // becomes "100010" and must then lie within Neu_Skr_Von_Debitoren to
                            // Neu_Skr_Bis_Debitoren inclusive. A multiplier of 1 or less leaves
                            // the number unchanged. A non-numeric result throws into the row
                            // catch.
                            PK.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(PK.AltKonto, faktoren.KrWechselAktiv);

                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                PK.KONTO = Convert.ToString(Convert.ToInt64(PK.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            if (Convert.ToInt64(PK.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(PK.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Out of range, the user is asked through Error_Multiplizieren: OK
                                // records the account in the hint list and goes on with the next
                                // row, any other answer returns from Konten at once, skipping the
                                // remaining rows and the final sort.
                                var dr = PK.Error_Multiplizieren("Debitoren");
                                if (dr == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(PK);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else
                            {
                                // Labels come from the general ledger object because both objects
                                // were filled from the same row.
                                PK.KURZBEZ = SSK.KURZBEZ;
                                PK.BEZEICHNUNG = SSK.BEZEICHNUNG;
                                PK.TypKonto = "D";

                                // Zusatzdateien

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UstIdentNr", out value))
                                {
                                    PK.USTID = line[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Steuernummer", out value))
                                {
                                    PK.STEUERNUMMER = line[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankkontonr", out value))
                                {
                                    PK.BANKKONTO1 = line[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankleitzahl", out value))
                                {
                                    PK.BLZ1 = line[value].Replace("\"", "");
                                }

                                // The old debtor number is looked up in Dict_Verdichtung; a hit,
                                // such as "10001" mapped to "1400", is converted with the general
                                // ledger converter and passed as a number to
                                // VerdichtungskontoErweitern. A miss leaves VERDICHTKONTO empty
                                // and skips both calls.
                                var strVerdichtungsKonto = string.Empty;
                                if (this.Dict_Verdichtung.ContainsKey(PK.AltKonto))
                                {
                                    strVerdichtungsKonto = this.Dict_Verdichtung[PK.AltKonto];
                                }

                                PK.VERDICHTKONTO = strVerdichtungsKonto;

                                if (!string.IsNullOrEmpty(PK.VERDICHTKONTO))
                                {
                                    // Verdichtungskonto mit dem Multiplikator ändern falls aktiviert.
                                    PK.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(PK.VERDICHTKONTO, faktoren.KrWechselAktiv);
                                    PK.VerdichtungskontoErweitern(Convert.ToInt64(PK.VERDICHTKONTO), faktoren);
                                }

                                thirdPartyProvidersImport.ListeStammDebitoren.Add(PK);
                                if (!this.Dict_Beschriftungen.ContainsKey(PK.KONTO))
                                {
                                    this.Dict_Beschriftungen.Add(PK.KONTO, PK.KURZBEZ);
                                }
                            }
                        }
                        else if (SSK.TypKonto.ToLower() == "k")
                        {
                            // Creditors go through the same steps as debtors, with the Kreditoren
                            // bounds, class K and ListeStammKreditoren.
                            PK.AltKonto = SSK.AltKonto;
                            if (double.TryParse(PK.AltKonto, out _))
                            {
                                PK.AltKonto = Convert.ToDouble(PK.AltKonto).ToString();
                            }

                            PK.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(PK.AltKonto, faktoren.KrWechselAktiv);

                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                PK.KONTO = Convert.ToString(Convert.ToInt64(PK.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The creditor bounds are inclusive; with a range of 70000 to 99999
                            // and multiplier 1, an old 69999 is refused and 70000 is accepted.
                            if (Convert.ToInt64(PK.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(PK.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                var dr = PK.Error_Multiplizieren("Kreditoren");
                                if (dr == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(PK);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else
                            {
                                PK.KURZBEZ = SSK.KURZBEZ;
                                PK.BEZEICHNUNG = SSK.BEZEICHNUNG;
                                PK.TypKonto = "K";

                                // Zusatzdateien

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UstIdentNr", out value))
                                {
                                    PK.USTID = line[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Steuernummer", out value))
                                {
                                    PK.STEUERNUMMER = line[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankkontonr", out value))
                                {
                                    PK.BANKKONTO1 = line[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankleitzahl", out value))
                                {
                                    PK.BLZ1 = line[value].Replace("\"", "");
                                }

                                var strVerdichtungsKonto = string.Empty;
                                if (this.Dict_Verdichtung.ContainsKey(PK.AltKonto))
                                {
                                    strVerdichtungsKonto = this.Dict_Verdichtung[PK.AltKonto];
                                }

                                PK.VERDICHTKONTO = strVerdichtungsKonto;

                                if (!string.IsNullOrEmpty(PK.VERDICHTKONTO))
                                {
                                    // Verdichtungskonto mit dem Multiplikator ändern falls aktiviert.
                                    PK.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(PK.VERDICHTKONTO, faktoren.KrWechselAktiv);
                                    PK.VerdichtungskontoErweitern(Convert.ToInt64(PK.VERDICHTKONTO), faktoren);
                                }

                                thirdPartyProvidersImport.ListeStammKreditoren.Add(PK);
                                if (!this.Dict_Beschriftungen.ContainsKey(PK.KONTO))
                                {
                                    this.Dict_Beschriftungen.Add(PK.KONTO, PK.KURZBEZ);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any other exception in a row goes to SSK.ErrorResult with the row number; OK
                    // skips that row, any other answer ends Konten without sorting.
                    var dr = SSK.ErrorResult(ex, count);
                    if (dr.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // This list came straight from PrepareData and is not the cached postings list, so
            // clearing it affects nothing else.
            prepareData.Clear();

            /// Alle Listen sortieren.
            try
            {
                // Sorting converts every KONTO to Int64. OrderBy runs lazily inside ToList, so if
                // one list holds a non-numeric number, the lists assigned before it are already
                // sorted, that list and those after it keep read order, and only a warning is
                // shown.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                _ = MessageBox.Show(ex.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        /// <summary>
        /// Turns every row of the cached postings file into a Buchung and hands all accepted ones
        /// at once to Buchungen_Einzeln_BSL4. Columns are found by name through Dict_Buchungen, so
        /// a column absent from index.xml leaves its field at the default. Skip accounts are
        /// dropped silently, unresolved accounts or counter-accounts go to the hint list, and
        /// postings whose amount nets to zero are dropped.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var LL = new List<Buchung>();
            var count = 0;

            // Uses the rows already cached when Verdichtungskonten ran first.
            var prepareData = GetBuchungen(path);
            foreach (var line in prepareData)
            {
                count++;

                var BU = new Buchung();
                var Ukonto = new Unterkonto();
                var strSortNum = string.Empty;
                /// Zeile für Fehlermeldung
                try
                {
                    BU.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DVBelegnummer", out var value))
                    {
                        _ = line[value].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Journalnummer", out value))
                    {
                        // Journalnummer becomes SortNumber; like the receipt numbers below,
                        // semicolons in it turn into hyphens, and the posting text loses
                        // semicolons and commas.
                        strSortNum = line[value].Replace("\"", "").Replace(";", "-");
                    }

                    BU.SortNumber = strSortNum;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out value))
                    {
                        BU.AltKonto = line[value].Replace("\"", "");
                        // The number is normalised through double and, if numeric, passed to
                        // SkipKonto_Check in Int64 form; an account that check reports is dropped
                        // without any hint.
                        if (double.TryParse(BU.AltKonto, out var result))
                        {
                            BU.AltKonto = Convert.ToDouble(BU.AltKonto).ToString();
                        }

                        bool ConvertResult;
                        if (double.TryParse(BU.AltKonto, out _))
                        {
                            ConvertResult = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(BU.AltKonto).ToString());
                        }
                        else
                        {
                            ConvertResult = kontenrahmen_Alt.SkipKonto_Check(BU.AltKonto);
                        }
                        if (ConvertResult)
                        {
                            continue;
                        }
                        // Ermitteln_Konto resolves the new number and sets Abgelehnt when it
                        // cannot; a refused account skips all later fields and the posting goes to
                        // the hint list in the else branch below.
                        BU.KONTO = BU.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Ukonto).ToString();
                        if (BU.Abgelehnt == false)
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Infogegenkonto", out value))
                            {
                                // The counter-account comes from Infogegenkonto with quotes and >
                                // removed. If Ermitteln_Gegenkonto refuses it, AltKonto and KONTO
                                // are overwritten with the counter-account values, so the hint
                                // list shows the number that failed.
                                BU.AltGegenkonto = line[value].Replace("\"", "").Replace(">", string.Empty);

                                // Konvertierung bei 20 = 20.0
                                if (double.TryParse(BU.AltGegenkonto, out _))
                                {
                                    BU.AltGegenkonto = Convert.ToDouble(BU.AltGegenkonto).ToString();
                                }

                                BU.GEGENKONTO = BU.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Ukonto).ToString();

                                /// Konto verwerfen. Fehleranzeige im Anschluss
                                if (BU.Abgelehnt == true)
                                {
                                    BU.AltKonto = BU.AltGegenkonto;
                                    BU.KONTO = BU.GEGENKONTO;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(BU);
                                    continue;
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out value))
                            {
                                BU.BELEGDATUM = line[value].Replace("\"", "");
                                // The receipt date is parsed with the current culture, checked by
                                // BelegdatumsPruefung_mit_BuchungsdatumTag and reused as posting
                                // date; WjMonat is the month within the fiscal year starting at
                                // Wj_Beginn, while the calendar month and year come straight from
                                // the date. A missing Belegdatum column leaves all date fields
                                // unset.
                                BU.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(BU.BELEGDATUM), faktoren);
                                BU.BUCHUNGSDATUMTAG = BU.BELEGDATUM;
                                BU.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, BU.BUCHUNGSDATUMTAG);

                                BU.KaldenderJahrMonat = DateTime.Parse(BU.BUCHUNGSDATUMTAG).Month.ToString();
                                BU.KaldenderJahrJahr = DateTime.Parse(BU.BUCHUNGSDATUMTAG).Year.ToString();
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out value))
                            {
                                BU.BELEGNR2 = line[value].Replace("\"", "").Replace(";", "-");
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("InterneBelegnummer", out value))
                            {
                                BU.BELEGNR = line[value].Replace("\"", "").Replace(";", "-");
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Text", out value))
                            {
                                BU.BUCHUNGSTEXT = line[value].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out value))
                            {
                                // An empty debit or credit cell leaves that amount at its default;
                                // signed values follow the same minus rule as the balance rows.
                                if (string.IsNullOrEmpty(line[value].Replace("\"", "")) == false)
                                {
                                    if (line[value].Replace("\"", "").Contains("-"))
                                    {
                                        BU.BetragSoll = Convert.ToDouble(line[value].Replace("\"", "").Replace("-", string.Empty)) * -1;
                                    }
                                    else
                                    {
                                        BU.BetragSoll = Convert.ToDouble(line[value].Replace("\"", ""));
                                    }
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out value))
                            {
                                if (string.IsNullOrEmpty(line[value].Replace("\"", "")) == false)
                                {
                                    if (line[value].Replace("\"", "").Contains("-"))
                                    {
                                        BU.BetragHaben = Convert.ToDouble(line[value].Replace("\"", "").Replace("-", string.Empty)) * -1;
                                    }
                                    else
                                    {
                                        BU.BetragHaben = Convert.ToDouble(line[value].Replace("\"", ""));
                                    }
                                }
                            }

                            /// Betrag
                            BU.BETRAG = Math.Round(BU.BetragSoll - BU.BetragHaben, 2);
                            // BETRAG is debit minus credit rounded to cents: debit 100 with an
                            // empty credit gives 100, an empty debit with credit 40 gives -40.
                            // Exactly 0, for example equal debit and credit, drops the posting.
                            if (BU.BETRAG == 0)
                            {
                                continue;
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle", out value))
                            {
                                BU.KOST1 = line[value].Replace("\"", "");
                                BU.GKOST1 = line[value].Replace("\"", "");

                                // Cost centre and cost object keep the raw value unless Dict_Kost1
                                // or Dict_Kost2 of the old chart maps it; GKOST1 and GKOST2 always
                                // mirror the final main values.
                                if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(BU.KOST1))
                                {
                                    BU.KOST1 = kontenrahmen_Alt.Dict_Kost1[BU.KOST1];
                                    BU.GKOST1 = BU.KOST1;
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostentraeger", out value))
                            {
                                BU.KOST2 = line[value].Replace("\"", "");
                                BU.GKOST2 = line[value].Replace("\"", "");

                                if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(BU.KOST2))
                                {
                                    BU.KOST2 = kontenrahmen_Alt.Dict_Kost2[BU.KOST2];
                                    BU.GKOST2 = BU.KOST2;
                                }
                            }

                            // Currency and BUCHUNGSSL are the same fixed values for every posting
                            // from this file.
                            BU.WAEHRUNGSID = "EUR";
                            BU.BUCHUNGSSL = "4";
                            LL.Add(BU);
                        }
                        else
                        {
                            // Reached when Ermitteln_Konto refused the main account; the posting
                            // goes to the hint list with the values set so far.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(BU);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A row error goes to ErrorResult with the 1-based row number; OK skips the
                    // row, any other answer returns before Buchungen_Einzeln_BSL4, so none of the
                    // collected postings are handed on.
                    var dr = BU.ErrorResult(ex, count);
                    if (dr.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // All accepted postings are passed in one call together with faktoren once the loop is
            // done.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(LL, faktoren);
        }

        /// <summary>
        /// 
        /// Zwei Buchungen bzw. die jeweilige Saldendifferenzen von EB bis Ende JVG.
        /// Anstatt einzelner Buchungen wird der Saldo in der Saldenliste aufaddiert.
        /// </summary>
        /// <param name="pathSaldenliste"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Buchungen_Saldenliste(string pathSaldenliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Builds postings from the balance rows instead of the postings file. Accounts come in
            // ascending order because SaldenlisteDiamant was sorted and GroupBy keeps
            // first-occurrence order. The first row resolves the account, then all rows are summed
            // into one Saldo by period. The result is one opening-balance posting against a
            // carryforward account plus up to two postings per month against
            // Neu_Skr_VerrechnungsKonto, one for debit and one for credit; months without movement
            // give none.
            foreach (var grp in SaldenlisteDiamant.GroupBy(k => k.Konto))
            {
                /// Variablen Monatsdifferenzen
                var SALD = new Saldo();
                var Ukonto = new Unterkonto();
                var Buchung = new Buchung();
                var intBuchungskreis = 0;

                // Monatsweise kommen die Salden. 
                // Sollte der Export aber nicht lückenlos sein, 
                // generiert das Programm auch nicht fehlende Monatsbuchungen. 
                // Das muss der Kunde im Nachhinein erstellen.

                var strAltKonto = string.Empty;
                var strKonto = string.Empty;
                var strUkontoKonto = string.Empty;

                // temp is a plain copy of the group so that rows can be addressed by index.
                var temp = new List<TempSaldenliste>();
                var count = 0;

                /// Import der Saldenliste.
                foreach (var Saldenzeile in grp)
                {
                    temp.Add(Saldenzeile);
                }

                try
                {
                    count = 0;
                    // SaldeZeile[1] = Konto / [3] = Kontotyp / [7] = Buchung.Periode / [9] = SollEw / [10] = HabenEw / [11] = IstEw
                    for (; count < temp.Count; count++)
                    {
                        // Only the first row of an account resolves it; strAltKonto, strKonto and
                        // strUkontoKonto carry that result to the postings built after the loop.
                        if (count == 0)
                        {
                            Buchung.AltKonto = temp[count].Konto.ToString();
                            if (double.TryParse(Buchung.AltKonto, out _))
                            {
                                Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto).ToString();
                            }

                            bool ConvertResult;
                            if (double.TryParse(Buchung.AltKonto, out _))
                            {
                                ConvertResult = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                            }
                            else
                            {
                                ConvertResult = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                            }
                            // For a skipped or refused account, continue only leaves this first
                            // row; strKonto stays empty, so the guard after the loop emits no
                            // posting at all for that account.
                            if (ConvertResult)
                            {
                                continue;
                            }

                            Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Ukonto).ToString();
                            if (Buchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                continue;
                            }

                            if (Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString())
                            {
                                continue;
                            }

                            if (Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())
                            {
                                continue;
                            }

                            if (Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                            {
                                continue;
                            }

                            strAltKonto = Buchung.AltKonto;
                            strKonto = Buchung.KONTO;
                            strUkontoKonto = Buchung.UKONTO_KONTO;
                        }

                        ///
                        /// Zeitraum in die Felder legen.
                        /// Monatssalden bzw. Periodensalden.
                        /// Nur die Differenzen werden in die Monate geschrieben.

                        /// Periode 0 ist der EB.
                        if (Convert.ToInt32(temp[count].PeriodePeriode) == 0)
                        {
                            // Each value is rounded to cents before being added, and several rows
                            // for the same period add up: two period-0 rows with debit 300 and 200
                            // give EbSoll 500.
                            SALD.EbSoll += Math.Round(temp[count].SollEw, 2);
                            SALD.EbHaben += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 1
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 1)
                        {
                            SALD.Soll01 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben01 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 2
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 2)
                        {
                            SALD.Soll02 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben02 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 3
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 3)
                        {
                            SALD.Soll03 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben03 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 4
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 4)
                        {
                            SALD.Soll04 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben04 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 5
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 5)
                        {
                            SALD.Soll05 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben05 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 6
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 6)
                        {
                            SALD.Soll06 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben06 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 7
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 7)
                        {
                            SALD.Soll07 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben07 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 8
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 8)
                        {
                            SALD.Soll08 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben08 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 9
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 9)
                        {
                            SALD.Soll09 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben09 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 10
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 10)
                        {
                            SALD.Soll10 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben10 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 11
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 11)
                        {
                            SALD.Soll11 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben11 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 12
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 12)
                        {
                            SALD.Soll12 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben12 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 13
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 13)
                        {
                            // Periods 13 and 14 are added into the month-12 fields, so their
                            // movements post in month 12; a period above 14 or below 0 matches no
                            // branch and is ignored.
                            SALD.Soll12 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben12 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 14
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 14)
                        {
                            SALD.Soll12 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben12 += Math.Round(temp[count].HabenEw, 2);
                        }
                    }

                    // EbSaldo is opening debit minus opening credit: EbSoll 500 and EbHaben 200
                    // give 300.
                    SALD.EbSaldo = Math.Round(SALD.EbSoll - SALD.EbHaben, 2);

                    /// Sachkonten
                    /// Saldovortrag in Sachkonten müssen aufbereitet werden.
                    if (!string.IsNullOrEmpty(strKonto))
                    {
                        // An opening balance of exactly 0 gets no posting; otherwise one
                        // BUCHUNGSSL 7 posting in fiscal month 1 carries the whole balance.
                        if (SALD.EbSaldo != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "7";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;

                            // The carryforward counter-account is chosen from the old number times
                            // a multiplier, not from the new number. With both multipliers 1,
                            // Neu_Skr_Bis_Sachkonten 9999 and debtors 10000 to 69999: old 1800
                            // gets Neu_Skr_Sv_Sach, 10001 gets Neu_Skr_Sv_Deb and 70001 falls to
                            // Neu_Skr_Sv_Kred. A non-numeric AltKonto throws into the account
                            // catch.
                            if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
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

                            Buchung.BETRAG = SALD.EbSaldo;
                            Buchung.WjMonat = 1;
                            // BuchungsMonat supplies the date for the fiscal month; it is written
                            // as a short date and read back with DateTime.Parse in the same
                            // culture to fill the calendar month and year.
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            // BELEGNR joins new number and fiscal month with an underscore, e.g.
                            // 4400_1; the debit and credit postings of the same month share it.
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // The debit movement of a month posts as a positive amount against
                        // Neu_Skr_VerrechnungsKonto with BUCHUNGSSL 4; a month whose debit total
                        // is 0 gets no debit posting.
                        if (SALD.Soll01 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll01;
                            Buchung.WjMonat = 1;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // The credit movement is negated, so month 1 with debit 1200 and credit
                        // 800 gives two postings on the same date and BELEGNR, +1200 and -800.
                        if (SALD.Haben01 != 0)
                        {
                            Buchung = new Buchung();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Ukonto = new Unterkonto();
                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben01 * -1;
                            Buchung.WjMonat = 1;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Months 2 to 12 repeat the month-1 pattern; only the Soll or Haben field
                        // read and the WjMonat written change, and the two must match or one
                        // month's movement would post in another.
                        if (SALD.Soll02 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll02;
                            Buchung.WjMonat = 2;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben02 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben02 * -1;
                            Buchung.WjMonat = 2;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Soll03 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll03;
                            Buchung.WjMonat = 3;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben03 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben03 * -1;
                            Buchung.WjMonat = 3;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Month 4 uses Soll04 and Haben04 with WjMonat 4, so its BELEGNR ends in
                        // _4.
                        if (SALD.Soll04 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll04;
                            Buchung.WjMonat = 4;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben04 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben04 * -1;
                            Buchung.WjMonat = 4;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Soll05 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll05;
                            Buchung.WjMonat = 5;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben05 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben05 * -1;
                            Buchung.WjMonat = 5;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Soll06 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll06;
                            Buchung.WjMonat = 6;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben06 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben06 * -1;
                            Buchung.WjMonat = 6;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Month 7 uses Soll07 and Haben07 with WjMonat 7, so its BELEGNR ends in
                        // _7.
                        if (SALD.Soll07 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll07;
                            Buchung.WjMonat = 7;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben07 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben07 * -1;
                            Buchung.WjMonat = 7;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Soll08 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll08;
                            Buchung.WjMonat = 8;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben08 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben08 * -1;
                            Buchung.WjMonat = 8;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Soll09 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll09;
                            Buchung.WjMonat = 9;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben09 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben09 * -1;
                            Buchung.WjMonat = 9;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Month 10 uses Soll10 and Haben10 with WjMonat 10, so its BELEGNR ends in
                        // _10.
                        if (SALD.Soll10 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll10;
                            Buchung.WjMonat = 10;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben10 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben10 * -1;
                            Buchung.WjMonat = 10;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Soll11 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll11;
                            Buchung.WjMonat = 11;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben11 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben11 * -1;
                            Buchung.WjMonat = 11;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Month 12 also carries whatever periods 13 and 14 added, so those
                        // movements post on the date BuchungsMonat gives for fiscal month 12.
                        if (SALD.Soll12 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Soll12;
                            Buchung.WjMonat = 12;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (SALD.Haben12 != 0)
                        {
                            Buchung = new Buchung();
                            Ukonto = new Unterkonto();

                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = intBuchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = strAltKonto;
                            Buchung.KONTO = strKonto;

                            Buchung.UKONTO_KONTO = strUkontoKonto;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = SALD.Haben12 * -1;
                            Buchung.WjMonat = 12;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The error handler gets count, the index of the failing row within the
                    // account, or the row count when the failure happens after the loop; OK moves
                    // on to the next account, any other answer stops, leaving postings already
                    // added in ListeBuchung.
                    var dr = Buchung.ErrorResult(ex, count);
                    if (dr.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
        }

        private void Saldenliste(string pathSaldenliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Turns the grouped balance rows into one Saldo per account with opening balance,
            // twelve monthly debit and credit totals, year totals and closing balance, filed by
            // new number into general ledger, debtor and creditor lists. In posting mode 0 it also
            // adds an opening-balance posting for each account with a nonzero opening balance,
            // because in that mode Buchungen_Saldenliste, which otherwise posts it, has not run.
            foreach (var grp in SaldenlisteDiamant.GroupBy(k => k.Konto))
            {
                /// Variablen Saldenliste
                var SALD = new Saldo();
                var Ukonto = new Unterkonto();
                var Buchung = new Buchung();

                var temp = new List<TempSaldenliste>();
                var count = 0;

                /// Import der Saldenliste.
                foreach (var Saldenzeile in grp)
                {
                    temp.Add(Saldenzeile);
                }

                try
                {
                    count = 0;
                    // SaldeZeile[1] = Konto / [3] = Kontotyp / [7] = Buchung.Periode / [9] = SollEw / [10] = HabenEw / [11] = IstEw
                    for (; count < temp.Count; count++)
                    {
                        if (count == 0)
                        {
                            // The first row of a group sets the header fields: closing date
                            // Wj_Ende, counter-account Neu_Skr_VerrechnungsKonto and the new
                            // number, converted with Konverter_Konto_Kontenplan and cut at a dot.
                            SALD.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                            SALD.MANDANT = faktoren.Mandant_Nummer_Neu;
                            SALD.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                            SALD.AltKonto = temp[count].Konto.ToString();
                            if (double.TryParse(SALD.AltKonto, out _))
                            {
                                SALD.AltKonto = Convert.ToDouble(SALD.AltKonto).ToString();
                            }

                            SALD.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(SALD.AltKonto, faktoren.KrWechselAktiv);
                            var split = SALD.KONTO.Split('.');
                            if (split.Length >= 2)
                            {
                                SALD.KONTO = split[0];
                            }

                            // NEU_KontoNummernErweiternKonto gets the new number as Int64 together
                            // with the old number; a non-numeric converted number throws here into
                            // the account catch.
                            SALD.NEU_KontoNummernErweiternKonto(Convert.ToInt64(SALD.KONTO), SALD.AltKonto, faktoren);
                        }

                        ///
                        /// Zeitraum in die Felder legen.
                        /// Monatssalden bzw. Periodensalden.
                        /// Nur die Differenzen werden in die Monate geschrieben.

                        /// Periode 0 ist der EB.
                        if (Convert.ToInt32(temp[count].PeriodePeriode) == 0)
                        {
                            // Same period mapping as in Buchungen_Saldenliste: 0 is the opening
                            // balance, 1 to 12 are months, 13 and 14 go into month 12 and any
                            // other period is ignored.
                            SALD.EbSoll += Math.Round(temp[count].SollEw, 2);
                            SALD.EbHaben += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 1
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 1)
                        {
                            SALD.Soll01 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben01 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 2
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 2)
                        {
                            SALD.Soll02 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben02 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 3
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 3)
                        {
                            SALD.Soll03 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben03 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 4
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 4)
                        {
                            SALD.Soll04 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben04 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 5
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 5)
                        {
                            SALD.Soll05 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben05 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 6
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 6)
                        {
                            SALD.Soll06 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben06 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 7
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 7)
                        {
                            SALD.Soll07 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben07 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 8
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 8)
                        {
                            SALD.Soll08 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben08 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 9
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 9)
                        {
                            SALD.Soll09 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben09 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 10
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 10)
                        {
                            SALD.Soll10 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben10 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 11
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 11)
                        {
                            SALD.Soll11 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben11 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 12
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 12)
                        {
                            SALD.Soll12 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben12 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 13
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 13)
                        {
                            SALD.Soll12 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben12 += Math.Round(temp[count].HabenEw, 2);
                        }

                        /// Periode 14
                        else if (Convert.ToInt32(temp[count].PeriodePeriode) == 14)
                        {
                            SALD.Soll12 += Math.Round(temp[count].SollEw, 2);
                            SALD.Haben12 += Math.Round(temp[count].HabenEw, 2);
                        }
                    }

                    var strBeschriftung = string.Empty;
                    // Labels come from Dict_Beschriftungen keyed by the new number, so a balance
                    // carries a label only when Konten stored the same number text; otherwise
                    // BEZEICHNUNG is empty.
                    if (this.Dict_Beschriftungen.ContainsKey(SALD.KONTO))
                    {
                        strBeschriftung = this.Dict_Beschriftungen[SALD.KONTO];
                    }

                    SALD.BEZEICHNUNG = strBeschriftung;
                    SALD.EbSaldo = Math.Round(SALD.EbSoll - SALD.EbHaben, 2);
                    // Worked example: EbSoll 500, EbHaben 200, monthly debits summing to 1000 and
                    // credits to 400 give EbSaldo 300, JvkzSoll 1000, JvkZHaben 400, JahrBewegung
                    // 600 and EndSaldo 900. Each sum is rounded to cents after adding.
                    SALD.JvkzSoll = Math.Round(SALD.Soll01 + SALD.Soll02 + SALD.Soll03 +
                        SALD.Soll04 + SALD.Soll05 + SALD.Soll06 + SALD.Soll07 + SALD.Soll08 +
                        SALD.Soll09 + SALD.Soll10 + SALD.Soll11 + SALD.Soll12, 2);

                    SALD.JvkZHaben = Math.Round(SALD.Haben01 + SALD.Haben02 + SALD.Haben03 +
                        SALD.Haben04 + SALD.Haben05 + SALD.Haben06 + SALD.Haben07 + SALD.Haben08 +
                        SALD.Haben09 + SALD.Haben10 + SALD.Haben11 + SALD.Haben12, 2);

                    SALD.JahrBewegung = Math.Round(SALD.JvkzSoll - SALD.JvkZHaben, 2);
                    SALD.EndSaldo = Math.Round(SALD.EbSaldo + SALD.JvkzSoll - SALD.JvkZHaben, 2);
                    // Festschreibung E-Bilanz
                    // 7.Ziffer 0-Sachkonten, 1-Debitoren, 2-Kreditoren
                    if (Convert.ToInt64(SALD.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        // General ledger accounts lie at or below Neu_Skr_Bis_Sachkonten, and
                        // anything outside the inclusive debtor range is treated as a creditor.
                        SALD.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(SALD);
                        // The balance line is added before the posting is built, so every continue
                        // below drops only the opening-balance posting, never the balance itself.
                        if (SALD.EbSaldo != 0)
                        {
                            if (faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                Buchung.BUCHUNGSKREIS = 0;
                                // count has reached temp.Count here, so SortNumber and BELEGNR
                                // carry the number of period rows of the account, e.g.
                                // "Saldovortrag 13" for an account with thirteen rows.
                                Buchung.SortNumber = "Saldovortrag" + " " + count;
                                Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                // The opening balance falls in fiscal month 1, e.g. also for a
                                // fiscal year starting on 01.07.
                                Buchung.WjMonat = 1;
                                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                Buchung.AltKonto = SALD.AltKonto;
                                if (double.TryParse(Buchung.AltKonto, out _))
                                {
                                    Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto).ToString();
                                }

                                // General ledger carryforwards pass the same skip check and
                                // Ermitteln_Konto as ordinary postings; after a successful lookup
                                // KONTO is replaced by the balance's own new number.
                                bool ConvertResult;
                                if (double.TryParse(Buchung.AltKonto, out _))
                                {
                                    ConvertResult = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    ConvertResult = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                                }
                                if (ConvertResult)
                                {
                                    continue;
                                }

                                Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Ukonto).ToString();
                                if (Buchung.Abgelehnt == true)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                    continue;
                                }
                                Buchung.KONTO = SALD.KONTO;
                                Buchung.BETRAG = SALD.EbSaldo;
                                if (Buchung.BETRAG == 0)
                                {
                                    continue;
                                }

                                // BetragSaldovortrag repeats the amount; the posting uses
                                // BUCHUNGSSL 7 and the receipt date Wj_Beginn, against
                                // Neu_Skr_Sv_Sach.
                                Buchung.BetragSaldovortrag = Buchung.BETRAG;
                                Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                                Buchung.BELEGNR = "Saldovortrag" + " " + (count).ToString();
                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                Buchung.BUCHUNGSSL = "7";
                                Buchung.BUCHUNGSTEXT = "Saldovortrag";
                                Buchung.TypKonto = "S";
                                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                            }
                        }
                    }
                    else if (Convert.ToInt64(SALD.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(SALD.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        SALD.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(SALD);
                        if (SALD.EbSaldo != 0)
                        {
                            if (faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                Buchung.BUCHUNGSKREIS = 0;
                                Buchung.SortNumber = "Saldovortrag" + " " + count;
                                Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                Buchung.WjMonat = 1;
                                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                // Debtor and creditor carryforwards skip the account check and
                                // take AltKonto in Int64 form, which throws for a non-numeric old
                                // number; the counter-account is Neu_Skr_Sv_Deb here and
                                // Neu_Skr_Sv_Kred in the creditor branch.
                                Buchung.AltKonto = Convert.ToInt64(SALD.AltKonto).ToString();
                                Buchung.KONTO = SALD.KONTO;
                                Buchung.BETRAG = SALD.EbSaldo;
                                if (Buchung.BETRAG == 0)
                                {
                                    continue;
                                }

                                Buchung.BetragSaldovortrag = Buchung.BETRAG;
                                Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                                Buchung.BELEGNR = "Saldovortrag" + " " + (count).ToString();

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                Buchung.BUCHUNGSSL = "7";
                                Buchung.BUCHUNGSTEXT = "Saldovortrag";
                                Buchung.TypKonto = "D";
                                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                            }
                        }
                    }
                    else
                    {
                        SALD.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(SALD);
                        if (SALD.EbSaldo != 0)
                        {
                            if (faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                Buchung.BUCHUNGSKREIS = 0;
                                Buchung.SortNumber = "Saldovortrag" + " " + count;
                                Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                Buchung.WjMonat = 1;
                                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                Buchung.AltKonto = Convert.ToInt64(SALD.AltKonto).ToString();
                                Buchung.KONTO = SALD.KONTO;
                                Buchung.BETRAG = SALD.EbSaldo;
                                if (Buchung.BETRAG == 0)
                                {
                                    continue;
                                }

                                Buchung.BetragSaldovortrag = Buchung.BETRAG;
                                Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                                Buchung.BELEGNR = "Saldovortrag" + " " + (count).ToString();

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                Buchung.BUCHUNGSSL = "7";
                                Buchung.BUCHUNGSTEXT = "Saldovortrag";
                                Buchung.TypKonto = "K";
                                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Error handling as in Buchungen_Saldenliste; an answer other than OK returns
                    // before the lists are sorted.
                    var dr = SALD.ErrorResult(ex, count);
                    if (dr.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            /// Alle Listen sortieren.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Every entry reached these lists after Convert.ToInt64(SALD.KONTO) succeeded in the
            // range test, so these sort keys convert without error.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private void OffenePosten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads offene_posten.csv into open items. Each item gets today's date as posting
            // date, BUCHUNGSSL 90, its new number, the fields present in Dict_Offeneposten, a
            // label from Dict_Beschriftungen and a clearing counter-account by account type. Every
            // item goes to its type list and to ListeOffenePosten; only the three type lists are
            // sorted, by number and receipt date, at the end.
            var prepareData = Faktoren.PrepareData(path, new string[] { "," }, this.encoding);

            var count = 0;
            foreach (var line in prepareData)
            {
                count++;
                var OP = new OffenerPosten();
                try
                {
                    // Today's date in the current culture's short format, not a date from the
                    // file, becomes the posting date.
                    OP.BUCHUNGSDATUMTAG = Convert.ToString(System.DateTime.Today.ToShortDateString());
                    OP.MANDANT = faktoren.Mandant_Nummer_Neu;
                    OP.BUCHUNGSSL = "90";

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Kontonummer", out var value))
                    {
                        OP.AltKonto = line[value].Replace("\"", "");
                        if (double.TryParse(OP.AltKonto, out _))
                        {
                            OP.AltKonto = Convert.ToDouble(OP.AltKonto).ToString();
                        }
                    }
                    else
                    {
                        // Without a Kontonummer column every row takes this continue, so no open
                        // items are produced.
                        continue;
                    }

                    // The number is converted with the general ledger converter for every account
                    // type, cut at a dot and passed as Int64 to NEU_KontoNummernErweiternKonto; a
                    // non-numeric result throws into the row catch.
                    OP.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(OP.AltKonto, faktoren.KrWechselAktiv);
                    var split = OP.KONTO.Split('.');
                    if (split.Length >= 2)
                    {
                        OP.KONTO = split[0];
                    }

                    OP.NEU_KontoNummernErweiternKonto(Convert.ToInt64(OP.KONTO), OP.AltKonto, faktoren);

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegdatum", out value))
                    {
                        OP.BELEGDATUM = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegnummer", out value))
                    {
                        OP.BELEGNR = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("InterneBelegnummer", out value))
                    {
                        OP.BELEGNR2 = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Betrag", out value))
                    {
                        // Same minus rule as for the balances: "-99" gives -99. A missing Betrag
                        // column leaves the amount at its default.
                        if (line[value].Replace("\"", "").Contains("-"))
                        {
                            OP.BETRAG = Convert.ToDouble(line[value].Replace("\"", "").Replace("-", string.Empty)) * -1;
                        }
                        else
                        {
                            OP.BETRAG = Convert.ToDouble(line[value].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Waehrung", out value))
                    {
                        OP.WAEHRUNGSID = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Infogegenkonto", out value))
                    {
                        OP.AltGegenKonto = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Text", out value))
                    {
                        OP.BUCHUNGSTEXT = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Valuta", out value))
                    {
                        OP.VALUTADATUM = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Faellig", out value))
                    {
                        OP.FaelligkeitsDatum = line[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Klasse", out value))
                    {
                        OP.TypKonto = line[value].Replace("\"", "");
                    }


                    var strBeschriftung = string.Empty;
                    if (this.Dict_Beschriftungen.ContainsKey(OP.KONTO))
                    {
                        strBeschriftung = this.Dict_Beschriftungen[OP.KONTO];
                    }

                    OP.KURZBEZ = strBeschriftung;

                    // The class comparison ignores letter case: only s and d are recognised, so
                    // other letters or a missing Klasse column end up as creditor items with the
                    // creditor clearing account.
                    if (string.Equals(OP.TypKonto, "S", StringComparison.OrdinalIgnoreCase))
                    {
                        OP.TypKonto = "S";
                        OP.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;
                        thirdPartyProvidersImport.ListeOpSachkonten.Add(OP);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(OP);
                    }
                    else if (string.Equals(OP.TypKonto, "D", StringComparison.OrdinalIgnoreCase))
                    {
                        OP.TypKonto = "D";
                        OP.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
                        thirdPartyProvidersImport.ListeOpDebitoren.Add(OP);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(OP);
                    }
                    else
                    {
                        OP.TypKonto = "K";
                        OP.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                        thirdPartyProvidersImport.ListeOpKreditoren.Add(OP);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(OP);
                    }
                }
                catch (Exception ex)
                {
                    // Row errors go to ErrorResult with the 1-based row number; any answer other
                    // than OK returns before the sort.
                    var dr = OP.ErrorResult(ex, count);
                    if (dr.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            prepareData.Clear();

            // Sorted by number as Int64, then by Belegdatum parsed with the current culture;
            // ListeOffenePosten itself keeps file order.
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpSachkonten = thirdPartyProvidersImport.ListeOpSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
        }
    }
}
