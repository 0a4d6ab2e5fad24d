using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;

using System.Xml;
using System.Windows.Forms;

using System.Text;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Two kinds of members live here: fixed answers that configure the conversion dialog, and
    /// reading steps. DatenEinlesen is the entry point for importing one client year;
    /// MandantenstammAusWirtschaftsjahr and MandantenAlleEinlesen discover clients and their years.
    /// </summary>
    public class Eurodata : IThirdPartyProvider
    {
        /// <summary>
        /// Maps a personal account to the collective ledger account it is posted against. It is
        /// filled by Verdichtungskonten and read by Konten.
        /// </summary>
        Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Windows-1252 is used for every CSV read in this class.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        /// <summary>
        /// Standardstrings und Werte
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        /// <summary>
        /// Among the flags in this block, only Buchungskreisverwaltung, Automatically and
        /// cbx_Aufbereitung_Enabled have setters. Every other flag returns a constant, so the
        /// dialog cannot change it for this provider.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        /// <summary>
        /// Starts as true, so a fresh instance reports automatic detection until a caller sets it
        /// otherwise.
        /// </summary>
        public bool Automatically { get; set; } = true;
        public bool chk_Anlagenbuchhaltung_Enabled { get { return true; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return true; } }
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }
        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }
        /// <summary>
        /// The client option is reported as checked but locked. The open-item lists are both
        /// unchecked and locked, so they cannot be turned on for this provider.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        /// <summary>
        /// This is only the provider's answer to the dialog. During the import, DatenEinlesen and
        /// Buchungen read the switch from faktoren.Dokumente_Aufbereiten instead.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return true; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return false; } }
        /// <summary>
        /// Prefix handling is switched off completely. Both replace and prepend are unchecked and
        /// disabled, and both prefix values are fixed at 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// The full type name. Split('.').Last() elsewhere reduces it to the class name that is
        /// stored as Provider.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Recognizes the export only when all four files are in the list. Names are compared
        /// case-insensitively, and their folder does not matter.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The expected names are written in lower case because each file name is lowered
            // before the comparison. For example, "KONTO_0.CSV" counts as konto_0.csv.
            string Eurodata_Konto = "konto_0.csv";
            string Eurodata_Journal2 = "journal2_0.csv";
            string Eurodata_Susa = "susa_0.csv";
            string Eurodata_Index = "index.xml";
            bool Exists_Konto = false;
            bool Exists_Journal2 = false;
            bool Exists_Susa = false;
            bool Exists_Index = false;

            // Each path can set at most one flag. Extra files in the list do not prevent a match,
            // and an empty list leaves all four flags false, so the result is false.
            foreach (var files in FremdanbieterInfos)
            {
                // FileInfo only splits the path here. Only Name is read, so the file does not have
                // to exist for the check to pass.
                var file = new FileInfo(files);

                if (file.Name.ToLower().Equals(Eurodata_Journal2))
                {
                    Exists_Journal2 = true;
                }

                if (file.Name.ToLower().Equals(Eurodata_Konto))
                {
                    Exists_Konto = true;
                }

                if (file.Name.ToLower().Equals(Eurodata_Susa))
                {
                    Exists_Susa = true;
                }

                if (file.Name.ToLower().Equals(Eurodata_Index))
                {
                    Exists_Index = true;
                }

            }


            // All four flags must be set. An export missing only index.xml, for example, is not
            // recognized, even though its three CSV files are present.
            return Exists_Journal2 && Exists_Konto && Exists_Susa && Exists_Index;
        }

        /// <summary>
        /// These are the names for which SetControls answers true. A new list is built on every
        /// call, so callers cannot change it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>()
            {
                "Eurodata",
                "edRewe-bwa",
                "Microdat Rodat"
            };
        }

        /// <summary>
        /// Returns true only for one of the embedded provider names, compared case-sensitively.
        /// </summary>
        public bool SetControls(string ProviderName)
        {

            bool exists = false;
            EmbeddedProvider();
            // The first exact match ends the loop. Example: "Microdat Rodat" returns true, but
            // "microdat rodat" or a name with a trailing space returns false.
            foreach (var w in EmbeddedProvider())
            {
                if (w == ProviderName)
                {
                    exists = true;
                    break;
                }
            }

            return exists;
        }

        /// <summary>
        /// With automatic detection the client is read directly. With manual detection a failed
        /// check returns a single entry with an empty client number, and only when the error dialog
        /// answers OK.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse is only used for the manual check and its error dialog. The automatic path
            // never calls it.
            var analysetool = new Analyse();
            List<Mandantenstamm> ListeMandant = new List<Mandantenstamm>();

            FileInfo file;
            string FileName;

            List<string> tempStammdaten = new List<string>();
            // The first record serves as a status carrier. In manual mode it is passed to the
            // check and its Result is read back below; the records added later for each client row
            // are separate objects.
            Mandantenstamm objMandant = new Mandantenstamm();



            // Ermittlung von Mandant und Wirtschaftsjahren aus Stammdaten

            if (ErkennungArt == "manuell")
            {
                // ErkennungArt must be exactly "manuell". Any other text, including a different
                // case or null, takes the automatic path and counts as a passed check.
                analysetool.FremdanbieterCheckManuell(ProviderName, PathZeitraum, objMandant);
            }
            else
            {
                objMandant.Result = true;
            }

            if (!objMandant.Result)
            {
                // The failed entry is added only when the dialog answer is "OK". With any other
                // answer nothing is added, and control falls through to the final return of an
                // empty list.
                if (analysetool.ErrorResult(ProviderName).ToString() == "OK")
                {
                    objMandant.Mandantennummer = string.Empty;
                    ListeMandant.Add(objMandant);
                    return ListeMandant;
                }
            }
            else
            { 
                // Holds every stammdaten.csv below the period folder. Its count decides between
                // the multi-year error and normal reading.
                List<string> tempJahre = new List<string>();

                // More than one stammdaten.csv in the period folder counts as several years and
                // returns a failed entry. With none, no client is read, and the balance-list step
                // has no entry to work on.
                tempJahre = Directory.EnumerateFiles(PathZeitraum, "stammdaten.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // Exactly one file, or none, goes on to reading. Example: two year folders each
                // with a stammdaten.csv give Count 2 and a single failed entry.
                if (tempJahre.Count > 1)
                {
                    objMandant.Error_AnzahlJahre_Result(tempJahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    tempJahre.Clear();
                    // The failed entry has an empty client number and Result false, so a caller
                    // can tell it apart from a client that was read.
                    objMandant.Mandantennummer = string.Empty;
                    objMandant.Result = false;
                    ListeMandant.Add(objMandant);
                    return ListeMandant;
                }
                else
                {
                    // There are two catch levels. A failure inside one stammdaten.csv shows a
                    // message and moves to the next file, while a failure in the enumeration
                    // itself ends the client search. The chart detection below runs in both cases.
                    try
                    {
                        // The search runs again with the same pattern. Because of the count check
                        // above it can yield at most one file.
                        foreach (string wj_files in Directory.EnumerateFiles(PathZeitraum, "stammdaten.csv", SearchOption.AllDirectories))
                        {
                            file = new FileInfo(wj_files);
                            FileName = file.Name.ToLower();
                            string FilePath = file.FullName;


                            try
                            {
                                // Every line of the file is treated as one client record. Each
                                // line is parsed on its own and produces its own period records.
                                tempStammdaten = File.ReadAllLines(FilePath, encoding).ToList();
                                for (int i = 0; i <= tempStammdaten.Count - 1; i++)
                                {
                                    // Fields are split on every ';', whether quoted or not, and
                                    // the quotes are removed per field afterwards. A ';' inside a
                                    // quoted value therefore moves all later columns.
                                    string[] split = tempStammdaten[i].Split(';');

                                    objMandant = new Mandantenstamm();
                                    // Column 0 fills both the name and the short name.
                                    objMandant.Name1 = split[0].Replace("\"", "");
                                    objMandant.Kurzbezeichnung = split[0].Replace("\"", "");
                                    objMandant.Strasse = split[1].Replace("\"", "");

                                    // "PLZ Ort" is split on spaces, and all words after the
                                    // postcode become the town. Example: "12345 Bad Soden"
                                    // gives "Bad Soden".
                                    string[] split2 = split[2].Replace("\"", "").Split(' ');
                                    // Without a space, the whole field becomes the postcode and
                                    // Ort is empty, because Skip(1) of a one-element array joins
                                    // to "".
                                    objMandant.Plz = split2[0];
                                    objMandant.Ort = string.Join(" ", split2.Skip(1));

                                    // Field 4 holds advisor and client number separated by a
                                    // space.
                                    string[] split4 = split[4].Replace("\"", "").Split(' ');
                                    // Without a space in field 4, split4[1] throws. The per-file
                                    // catch then reports it, and this file's remaining lines are
                                    // not read.
                                    objMandant.Beraternummer = split4[0];
                                    objMandant.Mandantennummer = split4[1];

                                    long prod;
                                    bool istNumerisch = long.TryParse(objMandant.Mandantennummer, out prod);
                                    if (!istNumerisch)
                                    {
                                        objMandant.Mandantennummer = string.Empty;
                                    }
                                    else
                                    {
                                        // Leading zeros are dropped: "00123" becomes "123". A
                                        // non-numeric client number becomes empty.
                                        objMandant.Mandantennummer = (Convert.ToInt64(objMandant.Mandantennummer)).ToString();
                                    }

                                    // The raw chart code from column 6 is kept until the switch
                                    // below maps it.
                                    objMandant.SKR = split[6].Replace("\"", "");

                                    // Source chart codes are mapped to the target chart: 13, 80
                                    // and 81 to 3, and 40 and 54 to 4. Other values pass through
                                    // unchanged.
                                    switch (objMandant.SKR)
                                    {

                                        case "13":
                                            objMandant.SKR = "3";
                                            break;
                                        case "40":
                                            objMandant.SKR = "4";
                                            break;
                                        case "54":
                                            objMandant.SKR = "4";
                                            break;
                                        case "80":
                                            objMandant.SKR = "3";
                                            break;
                                        case "81":
                                            objMandant.SKR = "3";
                                            break;
                                        default:
                                            break;
                                    }

                                    // Marks the chart as taken from the delivered data, not chosen
                                    // by the user.
                                    objMandant.SkrArt = "angeliefert";
                                    // Tax number and tax office number come from columns 11 and
                                    // 12. Together with the reads of columns 13, 14 and 16, a row
                                    // needs at least 17 fields; a shorter row throws before any
                                    // record for it is added.
                                    objMandant.SteuerNummer = split[11].Replace("\"", "");
                                    objMandant.FinanzamtNummer = split[12].Replace("\"", "");

                                    // Column 13 holds the taxation type code that is mapped just
                                    // below.
                                    var auswahl = split[13].Replace("\"", "");

                                    // 1 means soll, 2 means ist, and anything else means frei.
                                    if (auswahl == "1")
                                    {
                                        objMandant.VersteuerungsArt = "soll";
                                    }
                                    else if (auswahl == "2")
                                    {
                                        objMandant.VersteuerungsArt = "ist";
                                    }
                                    else
                                    {
                                        objMandant.VersteuerungsArt = "frei";
                                    }

                                    // Column 14 holds the filing period code. Example: "3" matches
                                    // none of the branches, so VersteuerungsZeitraum keeps
                                    // whatever the new record started with.
                                    var auswahl1 = split[14].Replace("\"", "");

                                    // 0 is monthly, 1 is quarterly, and 2 or empty is yearly.
                                    // Other values leave the period unset.
                                    if (auswahl1 == "0")
                                    {
                                        objMandant.VersteuerungsZeitraum = "monatlich";
                                    }
                                    else if (auswahl1 == "1")
                                    {

                                        objMandant.VersteuerungsZeitraum = "quartal";
                                    }
                                    else if (auswahl1 == "2")
                                    {

                                        objMandant.VersteuerungsZeitraum = "jahr";
                                    }
                                    else if (auswahl1 == "")
                                    {
                                        objMandant.VersteuerungsZeitraum = "jahr";
                                    }

                                    // The VAT ID comes from column 16, the last column read from
                                    // the row.
                                    objMandant.UstID = split[16].Replace("\"", "");
                                    // The folder of stammdaten.csv is stored as the source path,
                                    // and the index.xml search below starts there.
                                    objMandant.PathOriginalFibu = file.DirectoryName;
                                    // Only the class name is stored. Example: a full type name
                                    // "A.B.Eurodata" gives "Eurodata".
                                    objMandant.Provider = NameDerKlasse.Split('.').Last();
                                    objMandant.Result = true;

                                    // Ermittlung Wirtschaftsjahr:

                                    foreach (string FilesF in Directory.EnumerateFiles(objMandant.PathOriginalFibu, "index.xml", SearchOption.AllDirectories))
                                    {

                                        file = new FileInfo(FilesF);
                                        string path = file.Directory.Name;
                                        List<string> tempBeleg = new List<string>();
                                        XmlDocument xmlDoc = new XmlDocument();
                                        // A malformed index.xml throws here. The per-file catch
                                        // shows the message, and the rows after this one in
                                        // stammdaten.csv are not read.
                                        xmlDoc.Load(file.FullName);
                                        // GetElementsByTagName matches Media elements at any depth
                                        // below the root, not only direct children.
                                        XmlNodeList nodes = xmlDoc.DocumentElement.GetElementsByTagName("Media");
                                        for (int j = 0; j < nodes.Count; j++)
                                        {
                                            // InnerXml keeps child elements as text. Removing "/"
                                            // turns each closing "</Name>" into "<Name>", so the
                                            // split below cuts at opening and closing tags alike;
                                            // slashes inside the text are lost too.
                                            tempBeleg.Add(nodes[j].InnerXml.Replace("/", ""));
                                        }

                                        for (int zt = 0; zt < tempBeleg.Count; zt++)
                                        {
                                            //Belege auslesen

                                            string[] wort = { "<Name>" };
                                            // Splitting on "<Name>" keeps empty parts
                                            // (StringSplitOptions.None). The index used next
                                            // therefore counts tag positions, not only non-empty
                                            // texts.
                                            string[] xy = tempBeleg[zt].Split(wort, StringSplitOptions.None);
                                            // The period text is the third <Name> after splitting
                                            // the Media content (slashes already removed), with
                                            // the "Stammdaten " prefix dropped.
                                            string name = (xy[3].Replace("Stammdaten ", ""));
                                            string[] start_ende = { " ", "-" };
                                            // After splitting on spaces and hyphens, parts 1 and 2
                                            // are the start month and year, and parts 3 and 4 are
                                            // the end month and year.
                                            string[] xyz = name.Split(start_ende, StringSplitOptions.None);

                                            // The fiscal year always starts on day 01. The end day
                                            // is the last day of the end month, e.g. February 2024
                                            // gives 29.
                                            string WirtschaftsjahrBeginnTag = "01";
                                            // Spaces and dots are removed before the month lookup.
                                            // Example: "Jan." becomes "Jan" and then "01".
                                            string WirtschaftsjahrBeginnMonat = MonateXml(xyz[1].Replace(" ", "").Replace(".", string.Empty));
                                            string WirtschaftsjahrBeginnJahr = xyz[2].Replace(" ", "");

                                            string WirtschaftsjahrEndeJahr = xyz[4].Replace(" ", "");
                                            string WirtschaftsjahrEndeMonat = MonateXml(xyz[3].Replace(" ", "").Replace(".", string.Empty));
                                            // A month text that MonateXml does not know reaches
                                            // Convert.ToInt32 unchanged and throws. The per-file
                                            // catch then reports it, and the remaining entries and
                                            // rows of this file are lost.
                                            int WirtschaftsjahrEndeTag = DateTime.DaysInMonth(Convert.ToInt32(WirtschaftsjahrEndeJahr), Convert.ToInt32(WirtschaftsjahrEndeMonat));

                                            // The copy is taken from the previous record, which
                                            // may already carry another period.
                                            // MandantenstammKopieren copies only the client
                                            // fields, so every period field is set afresh below.
                                            objMandant = MandantenstammKopieren(objMandant);
                                            objMandant.WjBeginnTag = WirtschaftsjahrBeginnTag.ToString();
                                            objMandant.WjBeginnMonat = WirtschaftsjahrBeginnMonat.ToString();
                                            objMandant.WjBeginnJahr = WirtschaftsjahrBeginnJahr.ToString();
                                            // Jahr takes the start year, so a period running from
                                            // one calendar year into the next is labelled by the
                                            // year it begins.
                                            objMandant.Jahr = objMandant.WjBeginnJahr;

                                            objMandant.WjEndeTag = WirtschaftsjahrEndeTag.ToString();
                                            objMandant.WjEndeMonat = WirtschaftsjahrEndeMonat.ToString();
                                            objMandant.WjEndeJahr = WirtschaftsjahrEndeJahr.ToString();

                                            // Both dates are built as day.month.year text.
                                            // Example: Jan 2023 to Dez 2023 gives "01.01.2023" and
                                            // "31.12.2023".
                                            objMandant.WjBeginn = objMandant.WjBeginnTag + "." + objMandant.WjBeginnMonat + "." + objMandant.WjBeginnJahr;
                                            objMandant.WjEnde = objMandant.WjEndeTag + "." + objMandant.WjEndeMonat + "." + objMandant.WjEndeJahr;


                                            // Each Media entry gets its own copy of the client
                                            // record, so every entry keeps its own period.
                                            ListeMandant.Add(objMandant);
                                        }

                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // The message is shown and the loop moves to the next
                                // stammdaten.csv. Records already added from this file stay in the
                                // list.
                                MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }

                        }


                    }
                    catch (Exception ex)
                    {
                        // This ends the stammdaten search entirely. The chart detection below
                        // still runs on whatever records were collected.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }

                    //Ermittlung SKR 4 oder 7 --> Susa
                    try
                    {
                        // The chart detection works on the period folder as a whole. Every record
                        // from this call gets the same sample accounts.
                        List<string> SusaDaten = new List<string>();
                        List<string> SusaSaldenliste = new List<string>();

                        string KtoAktiv = string.Empty;
                        string KtoForderungen = string.Empty;
                        string KtoGeldtransit = string.Empty;
                        string KtoKasse = string.Empty;
                        string KtoSaldenvortrag = string.Empty;
                        string KtoSoftware = string.Empty;
                        string KtoVerbindlichkeiten = string.Empty;


                        // Only the first susa_0.csv that is enumerated is read, even when several
                        // exist below the period folder.
                        SusaDaten = Directory.EnumerateFiles(PathZeitraum, "susa_0.csv".ToLower(), SearchOption.AllDirectories).ToList(); ;
                        if (SusaDaten.Count > 0)
                        {
                            // Every row of the balance list is searched, including any header row.
                            // The first row whose description matches wins.
                            SusaSaldenliste = File.ReadAllLines(SusaDaten[0], encoding).ToList();
                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {

                                // Each search takes the first balance-list row whose description
                                // starts with the given text (lower case) and uses its account
                                // number. A non-numeric number leaves the empty string.
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    // A row without a ';' makes ElementAt(1) throw. The empty
                                    // catch at the end then ends the whole chart detection, and no
                                    // record gets account lengths.
                                    KtoAktiv = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoAktiv, out dbl);
                                    // When TryParse fails, the loop stops with the unparsed text
                                    // left in KtoAktiv. That text is then passed to SkrParameter.
                                    if (Test == false) { break; }
                                    // The number goes through double and then Int64 to normalize
                                    // it. Example: "01200" becomes 1200 and then "1200".
                                    KtoAktiv = dbl.ToString();
                                    KtoAktiv = Convert.ToString(Convert.ToInt64(KtoAktiv));
                                    break;
                                }

                            }

                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {
                                // This is the same first-match search, here for the trade
                                // receivables account.
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lieferungen und leistungen"))
                                {
                                    KtoForderungen = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoForderungen, out dbl);
                                    if (Test == false) { break; }
                                    KtoForderungen = dbl.ToString();
                                    KtoForderungen = Convert.ToString(Convert.ToInt64(KtoForderungen));
                                    break;
                                }

                            }

                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {
                                // This is the same first-match search, here for the
                                // cash-in-transit account.
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    KtoGeldtransit = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoGeldtransit, out dbl);
                                    if (Test == false) { break; }
                                    KtoGeldtransit = dbl.ToString();
                                    KtoGeldtransit = Convert.ToString(Convert.ToInt64(KtoGeldtransit));
                                    break;
                                }

                            }

                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {
                                // The match is a prefix test, so a description such as
                                // "Kassenbestand" also matches "kasse".
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    KtoKasse = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoKasse, out dbl);
                                    if (Test == false) { break; }
                                    KtoKasse = dbl.ToString();
                                    KtoKasse = Convert.ToString(Convert.ToInt64(KtoKasse));
                                    break;
                                }

                            }

                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {
                                // This description must match exactly, unlike the prefix tests
                                // around it.
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("saldenvorträge"))
                                {
                                    // Same conversion as for the bank account: leading zeros are
                                    // dropped, and a non-numeric number stops the search with the
                                    // raw text kept.
                                    KtoSaldenvortrag = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoSaldenvortrag, out dbl);
                                    if (Test == false) { break; }
                                    KtoSaldenvortrag = dbl.ToString();
                                    KtoSaldenvortrag = Convert.ToString(Convert.ToInt64(KtoSaldenvortrag));
                                    break;
                                }

                            }

                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {
                                // This is the same first-match search, here for the software asset
                                // account.
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                                {
                                    KtoSoftware = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoSoftware, out dbl);
                                    if (Test == false) { break; }
                                    KtoSoftware = dbl.ToString();
                                    KtoSoftware = Convert.ToString(Convert.ToInt64(KtoSoftware));
                                    break;
                                }

                            }

                            for (int i = 0; i < SusaSaldenliste.Count; i++)
                            {
                                // This is the same first-match search, here for the trade payables
                                // account.
                                if (SusaSaldenliste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                {
                                    KtoVerbindlichkeiten = SusaSaldenliste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                    double dbl;
                                    bool Test = double.TryParse(KtoVerbindlichkeiten, out dbl);
                                    if (Test == false) { break; }
                                    KtoVerbindlichkeiten = dbl.ToString();
                                    KtoVerbindlichkeiten = Convert.ToString(Convert.ToInt64(KtoVerbindlichkeiten));
                                    break;
                                }

                            }

                            // SkrParameter derives the chart details, including the ledger-account
                            // length, from the sample accounts found above.
                            foreach (Mandantenstamm eintrag in ListeMandant)
                            {
                                objMandant = eintrag;
                            // SkrParameter receives the record and all seven sample accounts, some
                            // of which may still be empty. LaengeSachkonten is read immediately
                            // afterwards.
                            objMandant.SkrParameter(objMandant, KtoAktiv, KtoForderungen, KtoGeldtransit, KtoKasse, KtoSoftware, KtoSaldenvortrag, KtoVerbindlichkeiten);

                            double result;
                            // When SkrParameter leaves the length empty or non-numeric, both
                            // length fields and their Art markers stay unset on this record.
                            bool resultbool = double.TryParse(objMandant.LaengeSachkonten, out result);
                            if (resultbool == true)
                            {
                                objMandant.Art_Laenge_Sachkonten = "ermittelt";
                                // Personal accounts are one digit longer than ledger accounts.
                                // Lengths below 4 are raised to 4 and 5.
                                objMandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(objMandant.LaengeSachkonten) + 1);
                                objMandant.Art_Laenge_Personenkonten = "Sachkonten +1";

                                // Example: ledger length 6 gives 6 and 7. Length 3 first gives a
                                // personal-account length of 4, and this check then raises the two
                                // lengths to 4 and 5.
                                if (Convert.ToInt32(objMandant.LaengeSachkonten) < 4)
                                {
                                    objMandant.LaengeSachkonten = "4";
                                    objMandant.LaengePersonenkonten = "5";
                                }

                            }
                            }

                        }

                        // Clears the local lists. Any exception in the detection above is
                        // swallowed by the empty catch, so the records keep their chart without
                        // lengths.
                        SusaDaten.Clear();
                        SusaSaldenliste.Clear();
                    }
                    catch (Exception)
                    {
                    }

                }
            }
            // The list may hold several periods per client row. It is empty when no stammdaten.csv
            // was found, or when a manual check failed and the dialog was not answered with OK.
            return ListeMandant;
        }

        /// <summary>
        /// Returns a new record carrying the client data read from stammdaten.csv, so that each
        /// period gets its own object.
        /// </summary>
        private Mandantenstamm MandantenstammKopieren(Mandantenstamm quelle)
        {
            // The period fields, Jahr and the account-length fields are not copied, so a copy
            // starts without them. The lengths are therefore set later in the chart detection, on
            // each copy.
            return new Mandantenstamm
            {
                Name1 = quelle.Name1,
                Kurzbezeichnung = quelle.Kurzbezeichnung,
                Strasse = quelle.Strasse,
                Plz = quelle.Plz,
                Ort = quelle.Ort,
                Beraternummer = quelle.Beraternummer,
                Mandantennummer = quelle.Mandantennummer,
                SKR = quelle.SKR,
                SkrArt = quelle.SkrArt,
                SteuerNummer = quelle.SteuerNummer,
                FinanzamtNummer = quelle.FinanzamtNummer,
                VersteuerungsArt = quelle.VersteuerungsArt,
                VersteuerungsZeitraum = quelle.VersteuerungsZeitraum,
                UstID = quelle.UstID,
                PathOriginalFibu = quelle.PathOriginalFibu,
                Provider = quelle.Provider,
                Result = quelle.Result
            };
        }

        /// <summary>
        /// Turns a German or English month abbreviation into "01"–"12". Unknown text is returned
        /// unchanged, which makes the later Convert.ToInt32 throw.
        /// </summary>
        private string MonateXml(string MonateXml)
        {
            // Unknown text is returned as given, in its original case. Every test runs even after
            // a match, but the inputs are distinct, so at most one assignment happens.
            string tempMonat = MonateXml;

            // The input is lowered before each comparison. Example: "JAN" and "Jan" both give
            // "01".
            if (MonateXml.ToLower() == "jan")
            {
                tempMonat = "01";
            }

            if (MonateXml.ToLower() == "feb")
            {
                tempMonat = "02";
            }

            // Both "mar" and the German "mär" give "03". Other English forms, such as "may", "oct"
            // or "dec", are not listed and are returned unchanged.
            if (MonateXml.ToLower() == "mar")
            {
                tempMonat = "03";
            }

            if (MonateXml.ToLower() == "mär")
            {
                tempMonat = "03";
            }

            if (MonateXml.ToLower() == "apr")
            {
                tempMonat = "04";
            }

            if (MonateXml.ToLower() == "mai")
            {
                tempMonat = "05";
            }

            if (MonateXml.ToLower() == "jun")
            {
                tempMonat = "06";
            }

            if (MonateXml.ToLower() == "jul")
            {
                tempMonat = "07";
            }

            if (MonateXml.ToLower() == "aug")
            {
                tempMonat = "08";
            }

            if (MonateXml.ToLower() == "sep")
            {
                tempMonat = "09";
            }

            if (MonateXml.ToLower() == "okt")
            {
                tempMonat = "10";
            }

            if (MonateXml.ToLower() == "nov")
            {
                tempMonat = "11";
            }

            if (MonateXml.ToLower() == "dez")
            {
                tempMonat = "12";
            }

            return tempMonat;
        }

        /// <summary>
        /// Reads every client and year below the folder. Only years whose chart and account length
        /// could be determined are added to both lists.
        /// </summary>
        public void MandantenAlleEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Toolbox.Common.Parameter.ParameterImport parameterImport, Faktoren faktoren, string pathImportMandanten)
        {
            FileInfo file;
            List<string> tempJahre = new List<string>();
            List<string> tempStammdaten = new List<string>();

            // Every stammdaten.csv below the folder counts as one client year. Unlike the period
            // method, any number of files is accepted.
            tempJahre = Directory.EnumerateFiles(pathImportMandanten, "stammdaten.csv", SearchOption.AllDirectories).ToList();


            for (int i = 0; i < tempJahre.Count; i++)
            {
                // A fresh record for each file. It is replaced again below before any field is
                // filled.
                Mandantenstamm tempStamm = new Mandantenstamm();
                file = new FileInfo(tempJahre[i]);
                // Paths containing "AFA" (case-sensitive) are skipped, so asset export folders are
                // not read as client years.
                if (!file.FullName.Contains("AFA"))
                {
                    StringReader sReader;
                    // The whole file is read, but only its first line is used as the client
                    // record.
                    tempStammdaten = File.ReadAllLines(tempJahre[i], encoding).ToList();


                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp;
                    try
                    {
                        sReader = new System.IO.StringReader(tempStammdaten[0]);
                        tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = true;
                        tfp.ReadFields();
                        tfp.Dispose();
                        sReader.Dispose();
                        sReader = null;
                    }
                    catch (Exception)
                    {
                        sReader = new System.IO.StringReader(tempStammdaten[0]);
                        tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = false;
                        tfp.ReadFields();
                        tfp.Dispose();
                        sReader.Dispose();
                        sReader = null;
                    }

                    try
                    {
                        string[] split = tempStammdaten[0].Split(';');

                        tempStamm = new Mandantenstamm();
                        tempStamm.Name1 = split[0].Replace("\"", "");
                        tempStamm.Kurzbezeichnung = split[0].Replace("\"", "");
                        tempStamm.Strasse = split[1].Replace("\"", "");

                        string[] split2 = split[2].Replace("\"", "").Split(' ');
                        tempStamm.Plz = split2[0];
                        tempStamm.Ort = string.Join(" ", split2.Skip(1));

                        string[] split4 = split[4].Replace("\"", "").Split(' ');
                        tempStamm.Beraternummer = split4[0];
                        // Without a space in field 4, split4[1] throws. The error dialog then
                        // names the problem, and the year is not added.
                        tempStamm.Mandantennummer = split4[1];

                        long prod;
                        bool istNumerisch = long.TryParse(tempStamm.Mandantennummer, out prod);
                        if (!istNumerisch)
                        {
                            tempStamm.Mandantennummer = string.Empty;
                        }
                        else
                        {
                            // Leading zeros are dropped: "0042" becomes "42". A non-numeric number
                            // becomes empty, which later makes Convert.ToInt64 in the ArchivDVD
                            // initializer throw and leaves the year out.
                            tempStamm.Mandantennummer = (Convert.ToInt64(tempStamm.Mandantennummer)).ToString();
                        }

                        // The chart code is mapped the same way as in the period method: 13, 80
                        // and 81 become 3, and 40 and 54 become 4.
                        tempStamm.SKR = split[6].Replace("\"", "");

                        switch (tempStamm.SKR)
                        {

                            case "13":
                                tempStamm.SKR = "3";
                                break;
                            case "40":
                                tempStamm.SKR = "4";
                                break;
                            case "54":
                                tempStamm.SKR = "4";
                                break;
                            case "80":
                                tempStamm.SKR = "3";
                                break;
                            case "81":
                                tempStamm.SKR = "3";
                                break;
                            default:
                                break;
                        }

                        tempStamm.SkrArt = "angeliefert";
                        tempStamm.SteuerNummer = split[11].Replace("\"", "");
                        tempStamm.FinanzamtNummer = split[12].Replace("\"", "");

                        var auswahl = split[13].Replace("\"", "");

                        if (auswahl == "1")
                        {
                            tempStamm.VersteuerungsArt = "soll";
                        }
                        else if (auswahl == "2")
                        {
                            tempStamm.VersteuerungsArt = "ist";
                        }
                        else
                        {
                            tempStamm.VersteuerungsArt = "frei";
                        }

                        var auswahl1 = split[14].Replace("\"", "");

                        if (auswahl1 == "0")
                        {
                            tempStamm.VersteuerungsZeitraum = "monatlich";
                        }
                        else if (auswahl1 == "1")
                        {

                            tempStamm.VersteuerungsZeitraum = "quartal";
                        }
                        else if (auswahl1 == "2")
                        {

                            tempStamm.VersteuerungsZeitraum = "jahr";
                        }
                        else if (auswahl1 == "")
                        {
                            tempStamm.VersteuerungsZeitraum = "jahr";
                        }


                        //Ermittlung SKR 4 oder 7 --> Susa
                        try
                        {
                            List<string> SusaDaten = new List<string>();
                            List<string> SusaSaldenliste = new List<string>();

                            string KtoAktiv = string.Empty;
                            string KtoForderungen = string.Empty;
                            string KtoGeldtransit = string.Empty;
                            string KtoKasse = string.Empty;
                            string KtoSaldenvortrag = string.Empty;
                            string KtoSoftware = string.Empty;
                            string KtoVerbindlichkeiten = string.Empty;


                            // The balance list is searched only below this year's own folder, so
                            // each year gets its own account lengths.
                            SusaDaten = Directory.EnumerateFiles(file.DirectoryName, "susa_0.csv".ToLower(), SearchOption.AllDirectories).ToList(); ;
                            if (SusaDaten.Count > 0)
                            {
                                // Only the first balance list found below this year's folder is
                                // read.
                                SusaSaldenliste = File.ReadAllLines(SusaDaten[0], encoding).ToList();
                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {

                                    // This uses the same first-match searches as the period
                                    // method, but each year uses its own balance list.
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        KtoAktiv = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoAktiv, out dbl);
                                        if (Test == false) { break; }
                                        KtoAktiv = dbl.ToString();
                                        KtoAktiv = Convert.ToString(Convert.ToInt64(KtoAktiv));
                                        break;
                                    }

                                }

                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lieferungen und leistungen"))
                                    {
                                        KtoForderungen = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoForderungen, out dbl);
                                        if (Test == false) { break; }
                                        KtoForderungen = dbl.ToString();
                                        KtoForderungen = Convert.ToString(Convert.ToInt64(KtoForderungen));
                                        break;
                                    }

                                }

                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        KtoGeldtransit = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoGeldtransit, out dbl);
                                        if (Test == false) { break; }
                                        KtoGeldtransit = dbl.ToString();
                                        KtoGeldtransit = Convert.ToString(Convert.ToInt64(KtoGeldtransit));
                                        break;
                                    }

                                }

                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        KtoKasse = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoKasse, out dbl);
                                        if (Test == false) { break; }
                                        KtoKasse = dbl.ToString();
                                        KtoKasse = Convert.ToString(Convert.ToInt64(KtoKasse));
                                        break;
                                    }

                                }

                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("saldenvorträge"))
                                    {
                                        KtoSaldenvortrag = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoSaldenvortrag, out dbl);
                                        if (Test == false) { break; }
                                        KtoSaldenvortrag = dbl.ToString();
                                        KtoSaldenvortrag = Convert.ToString(Convert.ToInt64(KtoSaldenvortrag));
                                        break;
                                    }

                                }

                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                                    {
                                        KtoSoftware = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoSoftware, out dbl);
                                        if (Test == false) { break; }
                                        KtoSoftware = dbl.ToString();
                                        KtoSoftware = Convert.ToString(Convert.ToInt64(KtoSoftware));
                                        break;
                                    }

                                }

                                for (int x = 0; x < SusaSaldenliste.Count; x++)
                                {
                                    if (SusaSaldenliste[x].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                    {
                                        KtoVerbindlichkeiten = SusaSaldenliste[x].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double dbl;
                                        bool Test = double.TryParse(KtoVerbindlichkeiten, out dbl);
                                        if (Test == false) { break; }
                                        KtoVerbindlichkeiten = dbl.ToString();
                                        KtoVerbindlichkeiten = Convert.ToString(Convert.ToInt64(KtoVerbindlichkeiten));
                                        break;
                                    }

                                }

                                // The sample accounts of this year alone decide the chart
                                // parameters and the ledger-account length of this record.
                                tempStamm.SkrParameter(tempStamm, KtoAktiv, KtoForderungen, KtoGeldtransit, KtoKasse, KtoSoftware, KtoSaldenvortrag, KtoVerbindlichkeiten);

                                double result;
                                bool resultbool = double.TryParse(tempStamm.LaengeSachkonten, out result);
                                if (resultbool == true)
                                {
                                    tempStamm.Art_Laenge_Sachkonten = "ermittelt";
                                    // Personal accounts are one digit longer than ledger accounts.
                                    // Example: ledger length 5 gives 6, and a length below 4 is
                                    // raised to 4 and 5 by the check that follows.
                                    tempStamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(tempStamm.LaengeSachkonten) + 1);
                                    if (Convert.ToInt32(tempStamm.LaengeSachkonten) < 4)
                                    {
                                        tempStamm.LaengeSachkonten = "4";
                                        tempStamm.LaengePersonenkonten = "5";
                                    }
                                }

                            }

                            SusaDaten.Clear();
                            SusaSaldenliste.Clear();
                        }
                        catch (Exception)
                        {
                        }


                        // UstID and the other remaining fields are set after the chart detection.
                        // A row too short for column 16 therefore throws only after that work has
                        // been done.
                        tempStamm.UstID = split[16].Replace("\"", "");
                        // The folder of this stammdaten.csv becomes the source path, and the
                        // index.xml search starts there.
                        tempStamm.PathOriginalFibu = file.DirectoryName;
                        tempStamm.Provider = NameDerKlasse.Split('.').Last();
                        tempStamm.Result = true;

                        //Ermittlung Wirtschaftsjahr:

                        foreach (string FilesF in Directory.EnumerateFiles(tempStamm.PathOriginalFibu, "index.xml", SearchOption.AllDirectories))
                        {

                            file = new FileInfo(FilesF);
                            string path = file.Directory.Name;
                            List<string> tempBeleg = new List<string>();
                            XmlDocument xmlDoc = new XmlDocument();
                            // A malformed index.xml throws here. The catch at the end then reports
                            // it, and the year is left out.
                            xmlDoc.Load(file.FullName);
                            XmlNodeList nodes = xmlDoc.DocumentElement.GetElementsByTagName("Media");
                            for (int j = 0; j < nodes.Count; j++)
                            {
                                tempBeleg.Add(nodes[j].InnerXml.Replace("/", ""));
                            }

                            for (int zt = 0; zt < tempBeleg.Count; zt++)
                            {
                                //Belege auslesen
                                string[] wort = { "<Name>" };
                                string[] xy = tempBeleg[zt].Split(wort, StringSplitOptions.None);
                                string name = (xy[3].Replace("Stammdaten ", ""));
                                string[] start_ende = { " ", "-" };
                                // The period text is split as in the period method, with empty
                                // parts kept. Parts 1 and 2 are the start month and year, and
                                // parts 3 and 4 are the end month and year.
                                string[] splitEndBegin = name.Split(start_ende, StringSplitOptions.None);

                                string WirtschaftsjahrBeginnTag = "01";

                                string WirtschaftsjahrBeginnMonat = MonateXml(splitEndBegin[1].Replace(" ", "").Replace(".", string.Empty));
                                string WirtschaftsjahrBeginnJahr = splitEndBegin[2].Replace(" ", "");

                                string WirtschaftsjahrEndeJahr = splitEndBegin[4].Replace(" ", "");
                                string WirtschaftsjahrEndeMonat = MonateXml(splitEndBegin[3].Replace(" ", "").Replace(".", string.Empty));
                                // Example: end month "02" and end year "2024" give 29. An unknown
                                // month text makes Convert.ToInt32 throw, and the year is left
                                // out.
                                int WirtschaftsjahrEndeTag = DateTime.DaysInMonth(Convert.ToInt32(WirtschaftsjahrEndeJahr), Convert.ToInt32(WirtschaftsjahrEndeMonat));

                                tempStamm.WjBeginnTag = WirtschaftsjahrBeginnTag.ToString();
                                tempStamm.WjBeginnMonat = WirtschaftsjahrBeginnMonat.ToString();
                                tempStamm.WjBeginnJahr = WirtschaftsjahrBeginnJahr.ToString();
                                tempStamm.Jahr = tempStamm.WjBeginnJahr;

                                tempStamm.WjEndeTag = WirtschaftsjahrEndeTag.ToString();
                                tempStamm.WjEndeMonat = WirtschaftsjahrEndeMonat.ToString();
                                tempStamm.WjEndeJahr = WirtschaftsjahrEndeJahr.ToString();

                                // Example: a period from Jan 2023 to Dez 2023 gives "01.01.2023"
                                // and "31.12.2023".
                                tempStamm.WjBeginn = tempStamm.WjBeginnTag + "." + tempStamm.WjBeginnMonat + "." + tempStamm.WjBeginnJahr;
                                tempStamm.WjEnde = tempStamm.WjEndeTag + "." + tempStamm.WjEndeMonat + "." + tempStamm.WjEndeJahr;

                            }



                        }

                        //anfügen an Kontenplan überprüfen auf multiplikator
                        string SolleLaenge = string.Empty;
                        // Both the chart and the ledger-account length are required. Without them
                        // the year is reported and left out.
                        if (tempStamm.SKR != null & !string.IsNullOrEmpty(tempStamm.LaengeSachkonten))
                        {

                            // Get_Addison_SKR receives the import parameters, 0, the chart number
                            // and the ledger length. Its int result is stored as text in
                            // Skr_Neu_Addison.
                            int sollLaenge = Kontenrahmen.Get_Addison_SKR(parameterImport, 0, Convert.ToInt32(tempStamm.SKR), Convert.ToInt32(tempStamm.LaengeSachkonten));
                            SolleLaenge = sollLaenge.ToString();


                            // Old and new values start out equal. The personal-account length is
                            // always ledger length + 1.
                            ArchivDVD temparchiv = new ArchivDVD
                            {
                                Berater = Convert.ToInt64(tempStamm.Beraternummer),
                                Mandant_Nr_Alt = Convert.ToInt64(tempStamm.Mandantennummer),
                                Mandant_Nr_Neu = Convert.ToInt64(tempStamm.Mandantennummer),
                                Name1 = tempStamm.Name1,
                                Skr_Alt = Convert.ToInt32(tempStamm.SKR),
                                Laenge_Sachkonten_Alt = Convert.ToInt32(tempStamm.LaengeSachkonten),
                                Laenge_Personenkonten_Alt = Convert.ToInt32(tempStamm.LaengeSachkonten) + 1,
                                Jahr = tempStamm.Jahr,
                                Skr_Neu_Basis = Convert.ToInt32(tempStamm.SKR),
                                Skr_Neu_Addison = SolleLaenge,
                                Laenge_Sachkonten_Neu = Convert.ToInt32(tempStamm.LaengeSachkonten),
                                Laenge_Personenkonten_Neu = Convert.ToInt32(tempStamm.LaengeSachkonten) + 1,
                                Path_Umleitung = string.Empty,
                                Provider = NameDerKlasse.Split('.').Last(),
                            };

                            // Both lists get their entries in the same step, so index i of
                            // ListeMandantenAlle and index i of ListeMandantenAlleBearbeiten
                            // describe the same client year.
                            thirdPartyProvidersImport.ListeMandantenAlle.Add(tempStamm);
                            thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Add(temparchiv);
                        }
                        else
                        {
                            // Jahr is empty in this message when no Media entry was read.
                            MessageBox.Show("Das Jahr " + tempStamm.Jahr + " bei Mandant " + tempStamm.Mandantennummer + " hat Fehler in den GDPdU Daten bei der Ermittlung des Kontenplans und wird nicht in die Liste aufgenommen! ", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }



                    }
                    catch (Exception ex)
                    {
                        // The message uses the exception text. The loop then goes on with the next
                        // stammdaten.csv.
                        MessageBox.Show(ex.Message, "Analyse alle Mandanten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }


            }

        }

        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            FileInfo file;
            // Lines from every journal2_0.csv found are collected here, and only when bookings are
            // selected.
            List<string> listeOriginalBuchungen = new List<string>();
            List<string> listeOriginalBelegeNamen = new List<string>();

            // Each path stays empty unless the matching file is found and its option is selected.
            // An empty path skips the matching step below.
            string pathFibuSachkonten = string.Empty;
            string pathFibuBuchungen = string.Empty;
            string pathAnlagenInventarStamm = string.Empty;
            string pathAnlagenInventarEntwicklung = string.Empty;
            string pathAnlagenInventarBewegung = string.Empty;

            //alle Importdateien der Fibu werden erst in Variablen  eingelesen iund dann verarbeitet
            //Durch den Aufeinanderfolgende Import der Dateien ist sichergestellt, dass zuerst die Kontenstämme eingelesen werden
            foreach (string tempPath in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                file = new FileInfo(tempPath);
                // The name is lowered once so that every test in the chain compares in lower case.
                string CsvName = file.Name.ToLower();

                {
                    if (CsvName.Equals("susa_0.csv"))
                    {
                        // susa_0.csv feeds both the account master data and the balance-based
                        // bookings, so either option is enough to remember its path.
                        if (faktoren.Chk_Sachkonten || faktoren.Chk_Saldenlisten)
                        {
                            pathFibuSachkonten = file.FullName;
                        }
                    }
                    else if (CsvName.Equals("journal2_0.csv"))
                    {
                        // A read failure shows a message, but pathFibuBuchungen stays set. The
                        // later steps then run with whatever lines were read before.
                        if (faktoren.Chk_Buchungen)
                        {
                            pathFibuBuchungen = file.FullName;
                            try
                            {
                                listeOriginalBuchungen.AddRange(File.ReadAllLines(pathFibuBuchungen, encoding).ToList());
                            }
                            catch (Exception e)
                            {
                                System.Windows.Forms.MessageBox.Show(e.Message, "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                    else if (CsvName.Contains("inventarmerkmale"))
                    {
                        if (faktoren.Chk_Anlagenbuchhaltung)
                        {
                            pathAnlagenInventarStamm = file.FullName;
                        }
                    }
                    else if (CsvName.Contains("inventarentwicklung"))
                    {
                        if (faktoren.Chk_Anlagenbuchhaltung)
                        {
                            pathAnlagenInventarEntwicklung = file.FullName;
                        }

                    }
                    else if (CsvName.Contains("inventarbewegung"))
                    {
                        if (faktoren.Chk_Anlagenbuchhaltung)
                        {
                            pathAnlagenInventarBewegung = file.FullName;
                        }

                    }

                }
            }

            string path = faktoren.Path_Import;
            // The switch is read from faktoren, not from this class's Dokumente_Aufbereiten
            // property, which is always true.
            if (faktoren.Dokumente_Aufbereiten)
            {
                // This second pass scans every CSV again, looking only for the receipt-name list.
                foreach (string tempPath in Directory.EnumerateFiles(path, "*.csv", SearchOption.AllDirectories))
                {
                    try
                    {
                        file = new FileInfo(tempPath);
                        // The receipt-name list is the first CSV whose file name contains
                        // "Beraternummer_MandantNummerAlt". The loop stops after the first file
                        // that reads successfully.
                        if (file.Name.ToLower().Contains(faktoren.Beraternummer + "_" + faktoren.Mandant_Nummer_Alt))
                        {
                            // The file name must contain "Beraternummer_MandantNummerAlt" in lower
                            // case. Example: adviser 123 and client 45 match "export_123_45.csv".
                            string pathFibuBelege = file.FullName;
                            try
                            {

                                listeOriginalBelegeNamen = File.ReadAllLines(pathFibuBelege, encoding).ToList();
                                // Belege_Ermitteln is called with faktoren only. The receipt list
                                // just read is passed later to Buchungen.
                                thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                                break;
                            }
                            catch (Exception)
                            {
                                // A read failure here is reported as a locked file, and the search
                                // goes on with the next matching file.
                                System.Windows.Forms.MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Belege Klarnamen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // This outer catch covers failures before the read, such as in building
                        // FileInfo, and the scan then goes on with the next file.
                        System.Windows.Forms.MessageBox.Show(e.Message, "Hinweis Import Belege Klarnamen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                }
            }

            // Field positions must be read from index.xml before Konten, Buchungen and
            // Buchungen_Saldenliste run, because all of them look up columns through
            // Dict_Kontenplan and Dict_Buchungen.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // The check is on the path, not on the lines. A journal whose read failed still runs
            // Verdichtungskonten with the lines collected so far.
            if(!string.IsNullOrEmpty(pathFibuBuchungen))
            {
                // Must run before Konten and Buchungen. Konten reads Dict_Verdichtung, and both
                // booking imports check dictSkipkonten.
                Verdichtungskonten(listeOriginalBuchungen, faktoren, kontenrahmen_Alt);
            }
            
            // The path is set when either the account or the balance-list option was selected, so
            // Konten runs in both cases.
            if(!string.IsNullOrEmpty(pathFibuSachkonten))
            {
                Konten(pathFibuSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // 0 builds bookings from the journal and 1 builds them from the balance list. Any
            // other value creates no bookings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(pathFibuBuchungen))
                {
                    // The receipt list is empty when document preparation is off or no list was
                    // found. BelegeKonvertieren then finds no match, so only an ID that itself
                    // ends in pdf or tif is kept as a link.
                    Buchungen(listeOriginalBuchungen, listeOriginalBelegeNamen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(pathFibuSachkonten))
                {
                    // The balance-list path is used again here, so the same susa_0.csv feeds both
                    // Konten and the balance-based bookings.
                    Buchungen_Saldenliste(pathFibuSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // All three fixed-asset files must exist. An empty development or movement path makes
            // ReadAllLines throw, which skips every asset step and shows the "incomplete" message.
            if (!string.IsNullOrEmpty(pathAnlagenInventarStamm) && faktoren.Chk_Anlagenbuchhaltung)
            {
                // A failure in any of the three reads, or an exception escaping one of the asset
                // steps, lands in this catch and shows the "incomplete" message.
                try
                {
                    List<string> listeOriginalAnlagenInventarStamm = new List<string>();
                    List<string> listeOriginalAnlagenEntwicklung = new List<string>();
                    List<string> listeOriginalAnlagenBewegung = new List<string>();

                    // All three files are read in full before any asset step starts, and every
                    // step receives the same lists.
                    listeOriginalAnlagenInventarStamm = File.ReadAllLines(pathAnlagenInventarStamm, encoding).ToList();
                    listeOriginalAnlagenEntwicklung = File.ReadAllLines(pathAnlagenInventarEntwicklung, encoding).ToList();
                    listeOriginalAnlagenBewegung = File.ReadAllLines(pathAnlagenInventarBewegung, encoding).ToList();

                    // The master step runs first and creates the carry-forward movement ("100").
                    // The AfA, addition, disposal and total movements are then appended in this
                    // order for every asset.
                    AnlagenbuchhaltungStamm(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, listeOriginalAnlagenBewegung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungAfa(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungZugang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungAbgang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, listeOriginalAnlagenBewegung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungSumme(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                catch (Exception)
                {
                    MessageBox.Show("Es konnten nicht alle Daten zur Anlagenbuchhaltung gefunden werden. Die GDPdU Ausgabe für die Anlagenbuchhaltung ist unvollständig.", "Daten Anlag unvollständig", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
        }

        /// <summary>
        /// Builds two results from the journal: Dict_Verdichtung, which maps a personal account to
        /// the collective account it is posted against, and the skip list on the old chart. Both
        /// are used by later steps.
        /// </summary>
        private void Verdichtungskonten(List<string> listeBuchungenVerdichtung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // The skip list is rebuilt from this journal on every call. Dict_Verdichtung is a
            // field and is not cleared here, so it keeps entries from earlier calls on the same
            // instance.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            //Hier wird die Liste der Gegenkonten im Journal2 ermittelt ---> GROUPBY
            var result = listeBuchungenVerdichtung.GroupBy(s => s.Split(';').ElementAt(15).Replace("\"", ""));
            //Schleife über GEGENKONTEN
            foreach (var item in result)
            {
                // The group is copied into a list so that it can be scanned twice by index: once
                // for the personal account and once for its counterpart.
                List<string> listeTempVerdichtung1 = new List<string>();
                //Schleife über Buchungen zum Gegenkonto
                foreach (var file in item)
                {
                    listeTempVerdichtung1.Add(file.ToString());
                }

                string KontoSachkonto = "0";
                string Gegenkonto = string.Empty;
                double Betrag = 0;
                string Soll_Haben = string.Empty;

                for (int j = 0; j < listeTempVerdichtung1.Count; j++)
                {
                    // Column 5 holds the account, column 6 the amount and column 8 the
                    // debit/credit flag, as used in both scans below.
                    string Temp = listeTempVerdichtung1[j].Split(';').ElementAt(5).Replace("\"", "");
                    // Rows whose account or amount cannot be converted are ignored, so a malformed
                    // row does not stop the search.
                    try
                    {
                        // A row counts as a personal account when its account number is longer
                        // than the old ledger-account length. Example: with length 4, "10001" (5
                        // digits) qualifies and "1200" does not. Only the first such row is taken;
                        // its amount and debit/credit flag become the pattern for the search
                        // below.
                        if (Convert.ToInt64(Temp.Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                        {
                            // The account is stored without leading zeros. Example: "010001"
                            // becomes "10001".
                            KontoSachkonto = Convert.ToInt64(Temp).ToString();
                            // A non-numeric amount throws here. The catch then skips this row, and
                            // the scan moves on to the next personal-account candidate.
                            Betrag = Convert.ToDouble(listeTempVerdichtung1[j].Split(';').ElementAt(6).Replace("\"", ""));
                            Soll_Haben = listeTempVerdichtung1[j].Split(';').ElementAt(8).Replace("\"", "");
                            break;
                        }

                    }
                    catch (Exception)
                    {

                    }

                }
                // "0" means no personal account was found in the group, and the counter-account
                // search is skipped.
                if(KontoSachkonto != "0")
                {
                    // This second scan only runs when a personal account was found. It looks for
                    // the row that balances it inside the same group.
                    for (int j = 0; j < listeTempVerdichtung1.Count; j++)
                    {

                        string Temp = listeTempVerdichtung1[j].Split(';').ElementAt(5).Replace("\"", "");
                        try
                        {
                            double Betrag2 = Convert.ToDouble(listeTempVerdichtung1[j].Split(';').ElementAt(6).Replace("\"", ""));
                            string Soll_Haben2 = listeTempVerdichtung1[j].Split(';').ElementAt(8).Replace("\"", "");
                            // The counter account is the first other account in the group that has
                            // the same amount and the same debit/credit flag. The carry-forward
                            // accounts for debtors and creditors are excluded, so they are never
                            // recorded as collective accounts.
                            if (Convert.ToInt64(Temp) != Convert.ToInt64(KontoSachkonto) && Betrag == Betrag2 && !string.IsNullOrEmpty(Temp) && Convert.ToInt64(Temp) != faktoren.Neu_Skr_Sv_Deb && Convert.ToInt64(Temp) != faktoren.Neu_Skr_Sv_Kred && Soll_Haben == Soll_Haben2)
                            {
                                // The counter account is stored without leading zeros, like the
                                // personal account. The two keys of the later lookups therefore
                                // match the normalized numbers used in Konten.
                                Gegenkonto = Convert.ToInt64(Temp).ToString();
                                break;
                            }
                        }
                        catch (Exception)
                        {

                        }
                    }
                }
                


                // Convert.ToInt64("0") is 0, so groups without a personal account or without a
                // matching counter account add nothing.
                if (Convert.ToInt64(KontoSachkonto) > 0 && !string.IsNullOrEmpty(Gegenkonto))
                {
                    // The first mapping found for a personal account wins; later groups cannot
                    // overwrite it.
                    if(!Dict_Verdichtung.ContainsKey(KontoSachkonto))
                    {
                        // Example: personal account 10001 posted against 1400 adds "10001" →
                        // "1400". Konten then looks up tempSK.AltKonto, which has also lost its
                        // leading zeros, against this key.
                        Dict_Verdichtung.Add(KontoSachkonto, Gegenkonto);
                    }
                    // Each collective account is put on the skip list, so Buchungen and
                    // Buchungen_Saldenliste drop bookings on it. Its totals are then not carried
                    // over a second time.
                    if(!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Gegenkonto))
                    {
                        // The key is the normalized counter account. Buchungen and
                        // Buchungen_Saldenliste test normalized account numbers against this same
                        // list.
                        kontenrahmen_Alt.dictSkipkonten.Add(Gegenkonto, 0);
                    }
                }
            }
        }

        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Both maps are replaced on every call. When index.xml is missing or unreadable they
            // stay empty, so Konten, Buchungen and Buchungen_Saldenliste find no KONTO_NR and skip
            // every row.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            string Filename = "index.xml";

            List<string> tempDaten = new List<string>();
            // Only the first journal found locates index.xml. Its layout is then applied to every
            // journal line collected in DatenEinlesen.
            tempDaten = Directory.EnumerateFiles(faktoren.Path_Import, "journal2_0.csv".ToLower(), SearchOption.AllDirectories).ToList();

            if (tempDaten.Count > 0)
            {
                // The journal path is wrapped in a DirectoryInfo. The first Parent is the folder
                // holding the CSV, and the second is the folder above it, where index.xml is
                // expected.
                DirectoryInfo dir = new DirectoryInfo(tempDaten.First());
                // Example: ".../Export/Daten/journal2_0.csv" has the parent ".../Export/Daten",
                // and its parent ".../Export" is where index.xml is looked for.
                dir = dir.Parent;
                dir = dir.Parent;



                if (System.IO.File.Exists((Path.Combine(dir.FullName, Filename))))
                {
                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(dir.FullName, Filename));

                        //Buchungen Tag Feldposition ermitteln dictionary Int   String
                        //Konto Tag Feldposition ermitteln


                        foreach (XmlNode tableNode in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {

                            // A Table without a URL child throws here. That ends the whole read
                            // through the outer catch, and the maps stay partly filled.
                            if ((tableNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("susa_0.csv"))
                            {
                                // A table with no VariableLength element makes the foreach below
                                // throw, and the catch moves on to the next table.
                                XmlNode FixedOrVarableNode_Zeile0 = tableNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Each distinct field name gets the next position. A repeated
                                    // name keeps its first position and does not advance the
                                    // counter. Example: KONTO_NR, KONTO_BEZ, KONTO_NR, EB_WERT
                                    // give 0, 1 and 2.
                                    int Laenge = new int();
                                    Laenge = 0;
                                    foreach (XmlNode childNode in FixedOrVarableNode_Zeile0.ChildNodes)
                                    {
                                        Datenfeld tempDatenfeld = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element is skipped without
                                            // advancing the counter, so non-field children do not
                                            // shift the column positions.
                                            tempDatenfeld.Feld = childNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            continue;
                                        }



                                        //hier die Namen des Feldes und die Position abspeichern
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(tempDatenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(tempDatenfeld.Feld, Laenge);
                                            Laenge = Laenge + 1;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    // If the balance-list table cannot be read, the journal check
                                    // for that same table node is skipped as well.
                                    continue;
                                }

                            }

                            // Journal fields go into Dict_Buchungen by the same counting rule. A
                            // table whose URL contains both names would fill both maps.
                            if ((tableNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journal2_0.csv"))
                            {
                                XmlNode FixedOrVarableNode_Zeile0 = tableNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int Laenge = new int();
                                    Laenge = 0;
                                    foreach (XmlNode childNode in FixedOrVarableNode_Zeile0.ChildNodes)
                                    {
                                        Datenfeld tempDatenfeld = new Datenfeld();
                                        try
                                        {
                                            tempDatenfeld.Feld = childNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            continue;
                                        }



                                        //hier die Namen des Feldes und die Position abspeichern
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(tempDatenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(tempDatenfeld.Feld, Laenge);
                                            Laenge = Laenge + 1;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    // The message says bookings cannot be taken over.
                                    // Dict_Buchungen keeps the fields read before the failure.
                                    MessageBox.Show("Die Feldbeschreibung des Journals in der index.xml konnte nicht gelesen werden. Buchungen können nicht übernommen werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }

                            }

                        }



                    }
                    catch (Exception ex)
                    {
                        // The message says the conversion is cancelled, but DatenEinlesen goes on
                        // with whatever the maps hold.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
                                        Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                                        "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Without index.xml both maps stay empty, and no account or booking row is
                    // imported.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }



            }


            tempDaten.Clear();
        }

        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each item is one balance-list row already split on ';'.
            List<string[]> text = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            // Z counts rows from 0 for the error dialog, including rows skipped by continue.
            int Z = -1;
            foreach (var item in text)
            {
                Z++;
                // Fresh records for each row: tempSK for ledger data, tempPK for personal
                // accounts, tempUK for an optional sub-account and tempSaldenliste for balances.
                Sachkonto tempSK = new Sachkonto();
                Unterkonto tempUK = new Unterkonto();
                Personenkonto tempPK = new Personenkonto();
                Saldo tempSaldenliste = new Saldo();
                int int_temp = 0;

                try
                {
                    //---------------------------- Sachkonten --------------------------------
                    {

                        //hier wird nun der Satzart für die spezifischen Spalten überschrieben müssen bzw die Feldbezeichnung innerhalb der XML datei

                        tempSK.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn; //ist Beginndatum beim Import der Konten
                        // Accounts carry the new client number and the fiscal-year start. Balances
                        // are dated at the fiscal-year end and use the clearing account as their
                        // counter account.
                        tempSK.MANDANT = faktoren.Mandant_Nummer_Neu;
                        tempPK.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn; //ist Beginndatum beim Import der Konten
                        tempPK.MANDANT = faktoren.Mandant_Nummer_Neu;
                        tempSaldenliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                        tempSaldenliste.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        tempSaldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // Without a KONTO_NR mapping every row is skipped, so no account or
                        // balance is imported.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out int_temp))
                        {
                            tempSK.AltKonto = item[int_temp].Replace("\"", "");
                            double dbl;
                            bool Test = double.TryParse(tempSK.AltKonto, out dbl);
                            // Parsing through double normalizes the number, e.g. "01200" becomes
                            // "1200".
                            if (Test == true)
                            {
                                tempSK.AltKonto = dbl.ToString();
                            }

                            // The conversion may return "account.sub" or a non-numeric value. Both
                            // cases are handled right below.
                            tempSK.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(tempSK.AltKonto, faktoren.KrWechselAktiv);
                            // A converted account that is not numeric is listed as rejected when
                            // no chart change is active. With a chart change it is dropped
                            // silently.
                            if (!double.TryParse(tempSK.KONTO, out dbl))
                            {
                                // The second check on KrWechselAktiv always holds in the else
                                // branch, so every non-numeric account is skipped once a chart
                                // change is active.
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    tempSK.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(tempSK);
                                    continue;
                                }
                                else
                                {
                                    if (faktoren.KrWechselAktiv)
                                    {
                                        continue;
                                    }
                                }
                            }
                        }
                        else
                        {
                            continue;
                        }

                        // When KONTO_BEZ is not mapped, the account keeps empty descriptions.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_BEZ", out int_temp))
                        {
                            tempSK.KURZBEZ = item[int_temp].Replace("\"", "");
                            tempSK.BEZEICHNUNG = item[int_temp].Replace("\"", "");
                        }

                        // A converted number of the form "account.sub" is split into the main
                        // account and a sub-account record. The ledger account then loses its
                        // descriptions, which move to the sub-account.
                        string[] strKontoNr = tempSK.KONTO.Split('.');

                        if (strKontoNr.Length > 1)
                        {
                            tempSK.KONTO = strKontoNr[0];

                            // The sub-account is built from the new client number, the year start,
                            // the sub part, the description and the main account.
                            tempUK.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, strKontoNr[1], tempSK.BEZEICHNUNG, strKontoNr[0]);
                            tempSK.KURZBEZ = "";
                            tempSK.BEZEICHNUNG = "";
                        }
                        double dblVal;

                        // The number is extended only when it is numeric after the split.
                        if (double.TryParse(tempSK.KONTO, out dblVal))
                        {
                            tempSK.Sachkonto_Nummern_Erweitern(tempSK, faktoren);
                        }

                        // An unreadable opening value becomes 0 instead of failing the row.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("EB_WERT", out int_temp))
                        {
                            try
                            {
                                tempSaldenliste.EbSaldo = Convert.ToDouble(item[int_temp].Replace("\"", ""));
                            }
                            catch (Exception)
                            {
                                tempSaldenliste.EbSaldo = 0;
                            }

                        }
                        // Without an AKTIV_PASSIV mapping, neither EbSoll nor EbHaben is set and
                        // EbSaldo stays as read.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("AKTIV_PASSIV", out int_temp))
                        {
                            tempSaldenliste.VorzeichenEB = item[int_temp].Replace("\"", "");

                            // "P" (liability side) stores the opening value as credit and turns
                            // the signed balance negative. Any other value is treated as debit.
                            if (tempSaldenliste.VorzeichenEB == "P")
                            {
                                tempSaldenliste.EbHaben = tempSaldenliste.EbSaldo;
                                tempSaldenliste.EbSaldo = tempSaldenliste.EbSaldo * -1;
                            }
                            else
                            {
                                tempSaldenliste.EbSoll = tempSaldenliste.EbSaldo;
                            }
                        }

                        // Unlike EB_WERT there is no fallback here. A non-numeric debit total
                        // throws and goes to the row error dialog.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_SOLL", out int_temp))
                        {
                            tempSaldenliste.JvkzSoll = Convert.ToDouble(item[int_temp].Replace("\"", ""));
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_HABEN", out int_temp))
                        {
                            tempSaldenliste.JvkZHaben = Convert.ToDouble(item[int_temp].Replace("\"", ""));
                        }

                        // Columns 7 and 8 are read by fixed position, not through the index.xml
                        // field map.
                        tempSaldenliste.SaldoLetzterMonat(Convert.ToDouble(item[7].Replace("\"", "")), Convert.ToDouble(item[8].Replace("\"", "")), faktoren);

                        // Example: opening 100 on the debit side, debit 50, credit 30 gives a year
                        // movement of 20 and an end balance of 120. On the liability side the same
                        // values give -100 + 50 - 30 = -80.
                        tempSaldenliste.JahrBewegung = Math.Round(tempSaldenliste.JvkzSoll - tempSaldenliste.JvkZHaben, 2);
                        // Both values are rounded to two decimals so that cent amounts compare
                        // cleanly.
                        tempSaldenliste.EndSaldo = Math.Round(tempSaldenliste.EbSaldo + tempSaldenliste.JvkzSoll - tempSaldenliste.JvkZHaben, 2);


                        //Inhalte der Listen in eine neue Sortierung schreiben Typ: Sx Dx Kx
                        if ((Convert.ToInt64(tempSK.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            tempSK.TypKonto = "S";
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(tempSK);

                            // A sub-account is only stored alongside a ledger account. Debtor and
                            // creditor rows never add one.
                            if (tempUK.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(tempUK);
                            }


                            // The balance record takes the ledger number, description and type of
                            // the account it belongs to, for the balance list.
                            tempSaldenliste.TypKonto = "S";
                            tempSaldenliste.AltKonto = tempSK.AltKonto;
                            tempSaldenliste.KONTO = tempSK.KONTO;
                            tempSaldenliste.BEZEICHNUNG = tempSK.BEZEICHNUNG;
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(tempSaldenliste);

                        }
                        else if ((Convert.ToInt64(tempSK.AltKonto) * faktoren.Multiplikator_Sachkonten) > faktoren.Neu_Skr_Bis_Sachkonten && (Convert.ToInt64(tempSK.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            tempPK.TypKonto = "D";
                            // Without a KONTO_NR mapping the debtor row is skipped. This cannot
                            // happen here, because the same lookup succeeded above.
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out int_temp))
                            {
                                tempPK.AltKonto = item[int_temp].Replace("\"", "");

                                // The normalized number from tempSK.AltKonto is converted here,
                                // not the raw text just stored in tempPK.AltKonto.
                                tempPK.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(tempSK.AltKonto, faktoren.KrWechselAktiv);
                                // The multiplier applies only when it is above 1. Example: 10001
                                // with multiplier 10 gives 100010, which must then fall inside the
                                // debtor range.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    tempPK.KONTO = Convert.ToString(Convert.ToInt64(tempPK.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // A debtor outside the debtor range after multiplying asks the
                                // user what to do. OK lists the record and skips it. Any other
                                // answer ends Konten immediately, so the sorting below does not
                                // run.
                                if (Convert.ToInt64(tempPK.KONTO) < faktoren.Neu_Skr_Von_Debitoren || (Convert.ToInt64(tempPK.KONTO) > faktoren.Neu_Skr_Bis_Debitoren))
                                {
                                    if (tempPK.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(tempPK);
                                        continue;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }

                            }
                            else
                            {
                                continue;
                            }




                            // All three description fields of a personal account take the same
                            // text.
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_BEZ", out int_temp))
                            {
                                tempPK.KURZBEZ = item[int_temp].Replace("\"", "");
                                tempPK.BEZEICHNUNG = item[int_temp].Replace("\"", "");
                                tempPK.BEZEICHNUNG2 = item[int_temp].Replace("\"", "");
                            }

                            // Empty when Verdichtungskonten found no mapping for this account, for
                            // example when no journal was present.
                            string verdichtungskonto = string.Empty;
                            // Dict_Verdichtung is keyed by the source personal account number
                            // found by Verdichtungskonten.
                            if (Dict_Verdichtung.ContainsKey(tempSK.AltKonto))
                            {
                                verdichtungskonto = Dict_Verdichtung[tempSK.AltKonto];
                            }
                            tempPK.VERDICHTKONTO = verdichtungskonto;
                            // The collective account goes through the same chart conversion as
                            // ledger accounts. It is only extended when the conversion returns a
                            // value.
                            tempPK.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(tempPK.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            if (!string.IsNullOrEmpty(tempPK.VERDICHTKONTO))
                            {
                                tempPK.VerdichtungskontoErweitern(Convert.ToInt64(tempPK.VERDICHTKONTO), faktoren);
                            }

                            // The debtor master is stored, then its balance. Both end up sorted by
                            // KONTO after the loop.
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(tempPK);

                            tempSaldenliste.TypKonto = "D";
                            tempSaldenliste.AltKonto = tempPK.AltKonto;
                            tempSaldenliste.KONTO = tempPK.KONTO;
                            tempSaldenliste.BEZEICHNUNG = tempPK.BEZEICHNUNG;
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(tempSaldenliste);
                        }
                        else
                        {
                            // Everything not classed as ledger or debtor lands here, and the
                            // creditor range check below then accepts or rejects it.
                            tempPK.TypKonto = "K";
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out int_temp))
                            {
                                tempPK.AltKonto = item[int_temp].Replace("\"", "");

                                // The personal-account conversion works on the normalized number
                                // in tempSK.AltKonto, as for debtors.
                                tempPK.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(tempSK.AltKonto, faktoren.KrWechselAktiv);
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    tempPK.KONTO = Convert.ToString(Convert.ToInt64(tempPK.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // This applies the same range check to creditors as the debtor
                                // check above, with the same OK-or-abort choice.
                                if (Convert.ToInt64(tempPK.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(tempPK.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (tempPK.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(tempPK);
                                        continue;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                            }
                            else
                            {
                                continue;
                            }

                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_BEZ", out int_temp))
                            {
                                tempPK.KURZBEZ = item[int_temp].Replace("\"", "");
                                tempPK.BEZEICHNUNG = item[int_temp].Replace("\"", "");
                                tempPK.BEZEICHNUNG2 = item[int_temp].Replace("\"", "");
                            }

                            string verdichtungskonto = string.Empty;
                            // The collective account is looked up and converted exactly as for
                            // debtors.
                            if (Dict_Verdichtung.ContainsKey(tempSK.AltKonto))
                            {
                                verdichtungskonto = Dict_Verdichtung[tempSK.AltKonto];
                            }
                            tempPK.VERDICHTKONTO = verdichtungskonto;
                            tempPK.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(tempPK.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            if (!string.IsNullOrEmpty(tempPK.VERDICHTKONTO))
                            {
                                tempPK.VerdichtungskontoErweitern(Convert.ToInt64(tempPK.VERDICHTKONTO), faktoren);
                            }

                            // The creditor master is stored, then its balance. Both lists are
                            // sorted after the loop.
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(tempPK);

                            tempSaldenliste.TypKonto = "K";
                            tempSaldenliste.AltKonto = tempPK.AltKonto;
                            tempSaldenliste.KONTO = tempPK.KONTO;
                            tempSaldenliste.BEZEICHNUNG = tempPK.BEZEICHNUNG;
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(tempSaldenliste);
                        }
                    }
                }
                catch (Exception e)
                {

                    // OK on the error dialog skips the row. Any other answer ends Konten without
                    // sorting the lists.
                    if (tempSK.ErrorResult(e, Z).ToString() == "OK")
                    {
                        // Z is the zero-based row index shown in the dialog.
                        continue;
                    }
                    else { return; }
                }
            }

            // Clears the parsed rows. The sorting below runs only when the loop was not left by
            // return.
            text.Clear();
            // Distinct relies on the equality of the record objects. The lists are then sorted by
            // numeric account, which throws if any KONTO is not numeric.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = (thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());

            // Sub-accounts are sorted but not passed through Distinct, unlike the master lists.
            thirdPartyProvidersImport.ListeStammUnterkonten = (thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());

            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = (thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());

            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = (thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());

            // Balance lists are only sorted, not de-duplicated. A ledger account that occurs twice
            // therefore keeps two balance records.
            thirdPartyProvidersImport.ListeSaldenDebitoren = (thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());
            thirdPartyProvidersImport.ListeSaldenKreditoren = (thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());
            thirdPartyProvidersImport.ListeSaldenSachkonten = (thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList());




        }

        private void Buchungen(List<string> listeOriginalbuchungen, List<string> listeOriginalBelegeNamen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sReader;
            // Bookings are gathered here and passed to Buchungen_Einzeln_BSL4 in one call after
            // the loop. A return from the error dialog therefore hands over nothing.
            List<Buchung> ListeTempBuchung = new List<Buchung>();

            for (int i = 0; i < listeOriginalbuchungen.Count; i++)
            {
                // A new booking and sub-account for each line. tempUK is passed to both account
                // lookups and may receive sub-account data from them.
                Buchung tempBuchung = new Buchung();
                Unterkonto tempUK = new Unterkonto();

                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;
                string[] split;
                // Each row is parsed with quote handling first. If that throws, it is parsed again
                // treating quotes as plain text.
                try
                {
                    sReader = new System.IO.StringReader(listeOriginalbuchungen[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReader);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReader.Dispose();
                    sReader = null;
                }
                catch (Exception)
                {
                    sReader = new System.IO.StringReader(listeOriginalbuchungen[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReader);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReader.Dispose();
                    sReader = null;
                }


                try

                {
                    tempBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;


                    //--------------------- Buchungen ----------------------
                    {
                        int int_temp = 0;
                        // Without a KONTO_NR mapping every line is skipped, and
                        // Buchungen_Einzeln_BSL4 receives an empty list.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_NR", out int_temp))
                        {

                            tempBuchung.AltKonto = split[int_temp].Replace("\"", "");

                            // The account is normalized through double so that, e.g., "01200" and
                            // "1200" hit the same skip-list entry.
                            double dblVal;
                            if (double.TryParse(tempBuchung.AltKonto, out dblVal))
                            {
                                tempBuchung.AltKonto = dblVal.ToString();
                            }

                            bool Zuweisung = false;
                            // The normalized text is parsed again so that the skip-list key has no
                            // fraction or leading zeros. Example: "01200" gives "1200".
                            if (double.TryParse(tempBuchung.AltKonto, out dblVal))
                            {
                                Zuweisung = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(tempBuchung.AltKonto).ToString());
                            }
                            else
                            {
                                Zuweisung = kontenrahmen_Alt.SkipKonto_Check(tempBuchung.AltKonto);
                            }
                            // Bookings on collective accounts found by Verdichtungskonten are
                            // dropped.
                            if (Zuweisung == true) { continue; }


                            // The result is turned into a string. Abgelehnt is checked right after
                            // this call, before any further field is read.
                            tempBuchung.KONTO = tempBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, tempUK).ToString();

                            // Rejected accounts are collected for the notice list instead of being
                            // imported.
                            if (tempBuchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(tempBuchung);
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }

                        // The counter account is optional. Without a GKTO_NR mapping, GEGENKONTO
                        // is never set for the line.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTO_NR", out int_temp))
                        {
                            tempBuchung.AltGegenkonto = split[int_temp].Replace("\"", "");

                            double dblVal;
                            if (double.TryParse(tempBuchung.AltGegenkonto, out dblVal))
                            {
                                tempBuchung.AltGegenkonto = dblVal.ToString();
                            }

                            // The counter account goes through the same lookup and rejection test
                            // as the account.
                            tempBuchung.GEGENKONTO = tempBuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, tempUK).ToString();

                            if (tempBuchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(tempBuchung);
                                continue;
                            }
                        }



                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UMSATZ", out int_temp))
                        {
                            // There is no fallback here. A non-numeric amount throws and goes to
                            // the row error dialog.
                            tempBuchung.BETRAG = Convert.ToDouble(split[int_temp].Replace("\"", ""));

                            // Zero-amount rows are dropped.
                            if (tempBuchung.BETRAG == 0)
                            {
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLL_HABEN", out int_temp))
                        {
                            // Only "H" flips the sign. Example: 250 with "H" becomes -250, while
                            // "S" or any other text keeps +250.
                            tempBuchung.BetragVorzeichen = split[int_temp].Replace("\"", "");
                            // Credit ("H") amounts are stored negative, so BETRAG carries the sign
                            // from here on.
                            if (tempBuchung.BetragVorzeichen == "H") { tempBuchung.BETRAG = tempBuchung.BETRAG * -1; }

                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STORNO_UST", out int_temp))
                        {
                            tempBuchung.GeneralumkehrGU = split[int_temp].Replace("\"", "");
                            if (tempBuchung.GeneralumkehrGU == "17") { tempBuchung.BETRAG = tempBuchung.BETRAG; }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHUNGSNUMMER", out int_temp))
                        {
                            // The booking number is stored before the journal line is read,
                            // because the sort key below is built from both.
                            tempBuchung.Buchungssatznummer = split[int_temp].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("JOURNAL_NR", out int_temp))
                        {
                            string tempZeile = string.Empty;
                            tempZeile = split[int_temp].Replace("\"", "");
                            // The sort key is booking number followed by journal line. Example:
                            // "12" and "3" give "123".
                            tempBuchung.SortNumber = tempBuchung.Buchungssatznummer + tempZeile;
                            // BELEGNR2 carries the same combined key as SortNumber.
                            tempBuchung.BELEGNR2 = tempBuchung.SortNumber;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_NR", out int_temp))
                        {
                            tempBuchung.BELEGNR = split[int_temp].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KOSTENSTELLE", out int_temp))
                        {
                            tempBuchung.KOST1 = split[int_temp].Replace("\"", "");
                            tempBuchung.GKOST1 = split[int_temp].Replace("\"", "");
                            // Dict_Kost1 maps old cost centres to new ones. An unmapped centre is
                            // kept, and booking and counter side always carry the same value.
                            if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(tempBuchung.KOST1))
                            {
                                tempBuchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[tempBuchung.KOST1];
                                tempBuchung.GKOST1 = tempBuchung.KOST1;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_DAT", out int_temp))
                        {
                            // The voucher date has a two-digit year, and "20" is put in front of
                            // it. Example: "31.12.23" becomes "31.12.2023". The booking date is
                            // taken from the voucher date.
                            string[] dateS = split[int_temp].Replace("\"", "").Split('.');
                            // The date must have the form day.month.year with three parts. A
                            // missing part makes dateS[2] throw, and the line goes to the error
                            // dialog.
                            string Tag = dateS[0];
                            string Monat = dateS[1];
                            string Jahr = dateS[2];
                            tempBuchung.BELEGDATUM = Tag + "." + Monat + ".20" + Jahr;
                            // The check receives the voucher date before it is copied into the
                            // booking date.
                            tempBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(tempBuchung.BELEGDATUM), faktoren);
                            tempBuchung.BUCHUNGSDATUMTAG = tempBuchung.BELEGDATUM;
                            // Example: with the fiscal year starting in April (4), a booking in
                            // February (2) gives (2 - 4 + 12) % 12 + 1 = 11, and one in April
                            // gives 1.
                            tempBuchung.WjMonat = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month - Convert.ToDateTime(faktoren.Wj_Beginn).Month + 12) % 12 + 1;
                            // Calendar year and month are stored separately from the fiscal month
                            // computed above.
                            tempBuchung.KaldenderJahrJahr = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Year).ToString();
                            tempBuchung.KaldenderJahrMonat = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month).ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_TEXT", out int_temp))
                        {
                            // Semicolons in the text are replaced so the field cannot split a
                            // ';'-separated output line.
                            tempBuchung.BUCHUNGSTEXT = split[int_temp].Replace("\"", "").Replace(";","-");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_ID", out int_temp))
                        {
                            tempBuchung.BUCH_USTID = split[int_temp].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DOKUMENTEN_ID", out int_temp))
                        {
                            // The document ID is read only when document preparation is on.
                            // Otherwise BELEGLINK stays unset.
                            if (faktoren.Dokumente_Aufbereiten)
                            {
                                tempBuchung.SuchstringBelegLink = split[int_temp].Replace("\"", "");

                                if (tempBuchung.SuchstringBelegLink != "")
                                {
                                    // The document ID is resolved to a file name through the
                                    // receipt list. An empty ID leaves BELEGLINK unset.
                                    tempBuchung.BELEGLINK = BelegeKonvertieren(tempBuchung.SuchstringBelegLink, faktoren, listeOriginalBelegeNamen);
                                }
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SATZ", out int_temp))
                        {
                            // The tax rate, tax type and special VAT case are copied as plain text
                            // into free fields 1 to 3.
                            tempBuchung.BU_FREIESFELD1 = split[int_temp].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STEUER_ART", out int_temp))
                        {
                            tempBuchung.BU_FREIESFELD2 = split[int_temp].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SONDER_VERHALT_UST", out int_temp))
                        {
                            tempBuchung.BU_FREIESFELD3 = split[int_temp].Replace("\"", "");
                        }
                        //Eurodata hat nur ein Datenformat, wodurch der Typ des Konto und des Gegenkontos ermittelt werden muss
                        tempBuchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(tempBuchung.AltKonto), faktoren);
                        tempBuchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(tempBuchung.AltGegenkonto), faktoren);

                        // A booking touching any carry-forward account (ledger, then debtor, then
                        // creditor) gets key "7" and keeps its amount as the carry-forward amount.
                        // All others get "4".
                        if (Convert.ToInt64(tempBuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(tempBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            tempBuchung.BUCHUNGSSL = "7";
                            tempBuchung.BetragSaldovortrag = tempBuchung.BETRAG;
                        }
                        else if (Convert.ToInt64(tempBuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(tempBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            tempBuchung.BUCHUNGSSL = "7";
                            tempBuchung.BetragSaldovortrag = tempBuchung.BETRAG;
                        }
                        else if (Convert.ToInt64(tempBuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(tempBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            tempBuchung.BUCHUNGSSL = "7";
                            tempBuchung.BetragSaldovortrag = tempBuchung.BETRAG;
                        }
                        else
                        {
                            tempBuchung.BUCHUNGSSL = "4";
                        }

                        // Only bookings that passed every check above reach the list.
                        ListeTempBuchung.Add(tempBuchung);
                    }
                }
                catch (Exception e)
                {
                    // i is the zero-based line index in the journal list, shown in the dialog.
                    if (tempBuchung.ErrorResult(e, i).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }

            // Bookings are collected locally and handed over in one call for BSL 4 processing.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(ListeTempBuchung, faktoren);
        }

        /// <summary>
        /// Turns a document ID into a file name by looking it up in the receipt list. The branches
        /// after the extension check change nothing, so the result is decided by the lookup and
        /// that check alone.
        /// </summary>
        private string BelegeKonvertieren(string tempBelege, Faktoren faktoren, List<string> listeOriginalBelegeNamen)
        {
            // Starts as the ID itself. Without a match, the extension check below tests the ID.
            string tempLink = tempBelege;

            // Index 0 is skipped as the header row.
            for (int k = 1; k < listeOriginalBelegeNamen.Count; k++)
            {
                // A plain split on ';'. A row too short for column 1 or 26 throws, and the catch
                // moves on to the next row.
                string[] split = listeOriginalBelegeNamen[k].Split(';');
                try
                {
                    // The document ID is matched against column 1, and the file name is taken from
                    // column 26. Spaces become "_" and ")" is removed, together with the
                    // replacements listed here.
                    if (tempLink == split[1])
                    {
                        tempLink = split[26].Replace("\"", "");
                        tempLink = tempLink.Replace(")", "");
                        tempLink = tempLink.Replace("ä", "_");
                        tempLink = tempLink.Replace("ü", "_");
                        tempLink = tempLink.Replace("ÃƒÂ¤", "__");
                        tempLink = tempLink.Replace("ÃƒÂ¼", "__");
                        tempLink = tempLink.Replace("ÃƒÂ¶", "__");
                        tempLink = tempLink.Replace("ÃƒÂŸ", "__");
                        tempLink = tempLink.Replace("Ã¤", "_");
                        tempLink = tempLink.Replace("Ã¢Â‚Â¬", "___");

                        tempLink = tempLink.Replace(" ", "_");

                        // The first matching row wins, so duplicate IDs later in the list are
                        // never used.
                        break;
                    }
                }
                catch (Exception)
                {
                    continue;
                }

            }

            // Only names ending in "pdf" or "tif" (any case) are kept. Anything else, including an
            // ID with no match, returns an empty link.
            if (tempLink.ToLower().EndsWith("pdf") || tempLink.ToLower().EndsWith("tif"))
            {
                if (tempLink.ToLower().Contains("pdf"))
                {
                    if (faktoren.Dokumente_SBA == 1) { }
                    else if (faktoren.Dokumente_Filesystem == 1)
                    {
                        if (faktoren.ZalvoVo == "Addison") { }
                        else if (faktoren.ZalvoVo == "Akte") { }
                    }
                    else if (faktoren.Dokumente_Docuware == 1) { }
                    else { }
                }
                else if (tempLink.ToLower().Contains("tif"))
                {
                    if (faktoren.Dokumente_SBA == 1) { }
                    else if (faktoren.Dokumente_Filesystem == 1)
                    {
                        if (faktoren.ZalvoVo == "Addison") { }
                        else if (faktoren.ZalvoVo == "Akte") { }
                    }
                    else if (faktoren.Dokumente_Docuware == 1) { }
                    else { }
                }
                else
                {
                    if (faktoren.Dokumente_SBA == 1) { }
                    else if (faktoren.Dokumente_Filesystem == 1) { }
                    else if (faktoren.Dokumente_Docuware == 1) { }
                    else { }
                }
            }
            else
            {
                // Example: a match with file name "Rechnung 1.docx" becomes "Rechnung_1.docx" and
                // is then emptied here.
                tempLink = "";
            }

            return tempLink;
        }

        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row of the balance list becomes up to three bookings: opening balance, debit
            // total and credit total.
            List<string[]> text = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            // Z counts rows from 0 for the error dialog.
            int Z = -1;
            foreach (var split in text)
            {
                Z++;

                // tempBuchung first holds the account lookup. It is replaced by a new booking for
                // each of the three bookings below.
                Saldo tempSaldo = new Saldo();
                Buchung tempBuchung = new Buchung();
                Unterkonto tempUK = new Unterkonto();
                int int_temp = 0;
                string Konto = string.Empty;
                string AltKonto = string.Empty;
                string UKonto = string.Empty;

                //---------------------------- Sachkonten --------------------------------

                try
                {
                    // Uses the balance-list layout in Dict_Kontenplan, like Konten, since the rows
                    // come from susa_0.csv.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out int_temp))
                    {
                        tempBuchung.AltKonto = split[int_temp].Replace("\"", string.Empty);

                        double dblVal;
                        if (double.TryParse(tempBuchung.AltKonto, out dblVal))
                        {
                            tempBuchung.AltKonto = dblVal.ToString();
                        }

                        bool Zuweisung = false;
                        if (double.TryParse(tempBuchung.AltKonto, out dblVal))
                        {
                            Zuweisung = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(tempBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            Zuweisung = kontenrahmen_Alt.SkipKonto_Check(tempBuchung.AltKonto);
                        }
                        // Accounts on the skip list from Verdichtungskonten get no bookings, so
                        // collective accounts are not carried over twice.
                        if (Zuweisung == true) { continue; }

                        tempBuchung.KONTO = tempBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, tempUK).ToString();

                        if (tempBuchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(tempBuchung);
                            continue;
                        }

                        // From here on, Konto holds the source number and AltKonto holds the
                        // converted one. The bookings below assign them back the other way round.
                        Konto = tempBuchung.AltKonto;
                        AltKonto = tempBuchung.KONTO;
                        // UKonto is the sub-account set by Ermitteln_Konto. Each of the bookings
                        // below takes it over.
                        UKonto = tempBuchung.UKONTO_KONTO;

                        // Carry-forward accounts themselves get no bookings, which keeps them from
                        // being booked against themselves.
                        if (tempBuchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || tempBuchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || tempBuchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) { continue; }

                    }
                    else { continue; }

                    // An unreadable opening value becomes 0, and no opening booking is then
                    // written.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("EB_WERT", out int_temp))
                    {
                        try
                        {
                            tempSaldo.EbSaldo = Convert.ToDouble(split[int_temp].Replace("\"", ""));
                        }
                        catch (Exception)
                        {
                            tempSaldo.EbSaldo = 0;
                        }


                    }
                    // "P" stores the opening value as credit and negates it, so the opening
                    // booking below gets a negative amount.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("AKTIV_PASSIV", out int_temp))
                    {
                        tempSaldo.VorzeichenEB = split[int_temp].Replace("\"", "");

                        if (tempSaldo.VorzeichenEB == "P")
                        {
                            tempSaldo.EbHaben = tempSaldo.EbSaldo;
                            tempSaldo.EbSaldo *= -1;
                        }
                        else
                        {
                            tempSaldo.EbSoll = tempSaldo.EbSaldo;
                        }

                    }

                    // The opening balance is booked against the matching carry-forward account. It
                    // is dated in fiscal month 1 with key "7".
                    if (tempSaldo.EbSaldo != 0)
                    {
                        // A new booking object makes each of the up to three bookings a separate
                        // entry in ListeBuchung.
                        tempBuchung = new Buchung();
                        tempUK = new Unterkonto();
                        tempBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        tempBuchung.BUCHUNGSKREIS = 0;
                        tempBuchung.BUCHUNGSSL = "7";

                        // This restores the normal meaning: AltKonto gets the source number and
                        // KONTO the converted one.
                        tempBuchung.AltKonto = Konto;
                        tempBuchung.KONTO = AltKonto;
                        tempBuchung.UKONTO_KONTO = UKonto;


                        // The counter account follows the number range: ledger up to the ledger
                        // end, debtor inside the debtor range, otherwise creditor. Personal
                        // accounts are tested with the personal-account multiplier.
                        if ((Convert.ToInt64(tempBuchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            tempBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if ((Convert.ToInt64(tempBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren && (Convert.ToInt64(tempBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            tempBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            tempBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        // The amount is signed. Example: a liability opening value of 500 was
                        // negated above and is booked as -500.
                        tempBuchung.BETRAG = tempSaldo.EbSaldo;

                        tempBuchung.WjMonat = 1;
                        // BuchungsMonat(1) gives the first fiscal month. The short date text is
                        // parsed back in the same culture to fill the calendar fields.
                        tempBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchung.WjMonat)).ToShortDateString();
                        tempBuchung.KaldenderJahrMonat = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month).ToString();
                        tempBuchung.KaldenderJahrJahr = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Year).ToString();
                        tempBuchung.BELEGDATUM = tempBuchung.BUCHUNGSDATUMTAG;
                        // The voucher number is account plus month. Example: "1200" in month 1
                        // gives "1200_1".
                        tempBuchung.BELEGNR = tempBuchung.KONTO + "_" + tempBuchung.WjMonat.ToString();
                        // Every opening booking gets this fixed text. Debit and credit totals get
                        // a different one.
                        tempBuchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(tempBuchung);
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_SOLL", out int_temp))
                    {
                        // There is no fallback here. A non-numeric debit total throws and goes to
                        // the row error dialog.
                        tempSaldo.JvkzSoll = Convert.ToDouble(split[int_temp].Replace("\"", ""));

                        // Debit and credit totals are booked against the clearing account with key
                        // "4". They are dated in the month that Saldo_LetzterMonat_WjMonat
                        // returns.
                        if (tempSaldo.JvkzSoll != 0)
                        {
                            tempBuchung = new Buchung();
                            tempUK = new Unterkonto();
                            tempBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchung.BUCHUNGSKREIS = 0;
                            tempBuchung.BUCHUNGSSL = "4";

                            tempBuchung.AltKonto = Konto;
                            tempBuchung.KONTO = AltKonto;
                            tempBuchung.UKONTO_KONTO = UKonto;

                            tempBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            tempBuchung.BETRAG = tempSaldo.JvkzSoll;

                            // Saldo_LetzterMonat_WjMonat receives the new booking's starting
                            // WjMonat and faktoren, and its result dates the booking.
                            tempBuchung.WjMonat = tempSaldo.Saldo_LetzterMonat_WjMonat(tempBuchung.WjMonat, faktoren);

                            tempBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchung.WjMonat)).ToShortDateString();
                            tempBuchung.KaldenderJahrMonat = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month).ToString();
                            tempBuchung.KaldenderJahrJahr = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Year).ToString();
                            tempBuchung.BELEGDATUM = tempBuchung.BUCHUNGSDATUMTAG;
                            // Example: account "1200" in fiscal month 12 gives "1200_12", so debit
                            // and credit totals of one account share a voucher number.
                            tempBuchung.BELEGNR = tempBuchung.KONTO + "_" + tempBuchung.WjMonat.ToString();
                            tempBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_HABEN", out int_temp))
                    {
                        // A zero credit total writes no booking, just as for the debit total.
                        tempSaldo.JvkZHaben = Convert.ToDouble(split[int_temp].Replace("\"", ""));

                        if (tempSaldo.JvkZHaben != 0)
                        {
                            tempBuchung = new Buchung();
                            tempUK = new Unterkonto();
                            tempBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchung.BUCHUNGSKREIS = 0;
                            tempBuchung.BUCHUNGSSL = "4";

                            tempBuchung.AltKonto = Konto;
                            tempBuchung.KONTO = AltKonto;
                            tempBuchung.UKONTO_KONTO = UKonto;

                            tempBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Credit totals are booked negative, matching the sign rule used for
                            // journal bookings.
                            tempBuchung.BETRAG = tempSaldo.JvkZHaben * -1;

                            // The fiscal month is found the same way as for the debit total, so
                            // both totals of an account fall in the same month.
                            tempBuchung.WjMonat = tempSaldo.Saldo_LetzterMonat_WjMonat(tempBuchung.WjMonat, faktoren);

                            tempBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchung.WjMonat)).ToShortDateString();
                            tempBuchung.KaldenderJahrMonat = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month).ToString();
                            tempBuchung.KaldenderJahrJahr = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Year).ToString();
                            tempBuchung.BELEGDATUM = tempBuchung.BUCHUNGSDATUMTAG;
                            tempBuchung.BELEGNR = tempBuchung.KONTO + "_" + tempBuchung.WjMonat.ToString();
                            tempBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchung);
                        }
                    }
                }
                catch (Exception e)
                {
                    // OK skips the row. Any other answer stops the balance-based import.
                    if (tempBuchung.ErrorResult(e, Z).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }

            // Clears the parsed rows. A return from the error dialog skips this, but the bookings
            // already added stay in ListeBuchung.
            text.Clear();
        }

        /// <summary>
        /// Builds asset master and development records plus the carry-forward movement. An asset is
        /// matched to its development row by the ID in column 1 of both files.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sReaderInventarstamm;
            // Every line of the master file is processed, including any header. A header or other
            // non-numeric line fails a conversion and goes to the error dialog.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Wirtschaftsguttabelle

                string[] split;
                Wirtschaftsgut tempWG3 = new Wirtschaftsgut();
                Inventarentwicklung tempInvEn = new Inventarentwicklung();
                InventarBewegung tempInvBew = new InventarBewegung();

                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;

                // Each line is parsed with quote handling first, then without quotes if that
                // throws. This same pattern is used in all five asset steps.
                try
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }
                catch (Exception)
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }

                try
                {
                    tempWG3.Buchungskreis = 0;
                    // Column 1 is both the asset ID and the inventory number. The development and
                    // movement files are matched by it.
                    tempWG3.WgId = split[1].Replace("\"", "");
                    tempWG3.Inventarnummer = split[1].Replace("\"", "");
                    tempWG3.InventarBezeichnung = split[2].Replace("\"", "");

                    // The account goes through Int64 first, so leading zeros are dropped before
                    // the chart conversion.
                    long konto_alt = Convert.ToInt64(split[3].Replace("\"", ""));
                    // A converted "account.sub" keeps only the main account. Any sub-account part
                    // is dropped for assets.
                    string[] kontensplit = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto_alt), faktoren.KrWechselAktiv).Split('.');
                    tempWG3.FibuKonto = Convert.ToInt64(kontensplit[0]);

                    tempWG3.NEU_KontoNummernErweiternKonto(Convert.ToInt64(tempWG3.FibuKonto), faktoren);

                    tempWG3.AKHKDatum = split[4].Replace("\"", "");
                    tempWG3.Afa_Art = split[5].Replace("\"", "");
                    if (string.IsNullOrEmpty(tempWG3.Afa_Art))
                    {
                        // An empty depreciation type defaults to "80". Known texts are replaced by
                        // their codes.
                        tempWG3.Afa_Art = "80";
                    }
                    else
                    {
                        // Each Replace swaps the matching text, case-sensitively. Example:
                        // "Linear" becomes "1" and "GWG-Vollabschreibung" becomes "4", while an
                        // unknown text stays unchanged.
                        tempWG3.Afa_Art = tempWG3.Afa_Art.Replace("Linear", "1");
                        tempWG3.Afa_Art = tempWG3.Afa_Art.Replace("GWG-Vollabschreibung", "4");
                        tempWG3.Afa_Art = tempWG3.Afa_Art.Replace("Geom.-degressiv", "2");
                        tempWG3.Afa_Art = tempWG3.Afa_Art.Replace("Gebäude-linear", "1");
                    }



                    // Column 7 is the depreciation start date. It may be empty.
                    tempWG3.Afa_BeginnDatum = split[7].Replace("\"", "");

                    if (!string.IsNullOrEmpty(split[7].Replace("\"", "")))
                    {
                        // When a depreciation start date is given and differs from the acquisition
                        // date, the acquisition date is set to it.
                        if (Convert.ToDateTime(tempWG3.Afa_BeginnDatum) != Convert.ToDateTime(tempWG3.AKHKDatum))
                        {
                            tempWG3.AKHKDatum = tempWG3.Afa_BeginnDatum;
                        }
                    }


                    // Column 8 is the useful life in months, and column 13 is the special
                    // depreciation text tested further down.
                    tempWG3.NutzungsdauerMonate = Convert.ToInt32(split[8].Replace("\"", ""));
                    tempWG3.SAfaArtText = split[13].Replace("\"", "");

                    // Only the first development row with the same ID is used.
                    for (int k = 0; k < listeOriginalAnlagenEntwicklung.Count; k++)
                    {
                        // Every development line is split again for each test. The search is
                        // linear for each asset.
                        if (tempWG3.WgId == listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(1).Replace("\"", ""))
                        {


                            // Development columns used here: 2 is cost at year start, 6 is cost at
                            // year end, 7 is depreciation at year start, 8 is this year's
                            // depreciation, 9 is depreciation on disposals, 11 is depreciation at
                            // year end, 3 is additions, 4 is disposals and 5 is transfers.
                            tempWG3.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(2).Replace("\"", ""));
                            tempWG3.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(6).Replace("\"", ""));

                            tempInvEn.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(7).Replace("\"", ""));

                            var AkHkZugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));

                            if (tempWG3.AKHKBeginnWj == 0)
                            {
                                tempInvEn.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));
                            }

                            tempInvEn.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", "")); ;
                            // Column 9 fills Afa_Abgang, and column 11 the accumulated
                            // depreciation at year end.
                            tempInvEn.Afa_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(9).Replace("\"", ""));
                            tempInvEn.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(11).Replace("\"", ""));
                            tempInvEn.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(3).Replace("\"", ""));
                            tempInvEn.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(4).Replace("\"", ""));
                            tempInvEn.Akhk_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(5).Replace("\"", ""));

                            // A negative transfer is moved to the minus field, so the plus field
                            // never holds a negative value.
                            if (tempInvEn.Akhk_UmbuchungPlus < 0)
                            {
                                tempInvEn.Akhk_UmbuchungMinus = tempInvEn.Akhk_UmbuchungPlus;
                                tempInvEn.Akhk_UmbuchungPlus = 0;
                            }

                            // Book value at the start is cost minus accumulated depreciation,
                            // rounded to cents. Example: 1000 - 400 = 600.
                            var StWertTemp = Math.Round(tempWG3.AKHKBeginnWj - tempInvEn.Afa_BeginnWj, 2);
                            tempInvEn.Buchwert_BeginnWj = StWertTemp;
                            // Example: year-end cost 1200 and year-end depreciation 500 give a
                            // book value of 700.
                            tempInvEn.Buchwert_EndeWj = Math.Round(tempWG3.AKHKEndeWj - tempInvEn.Afa_EndeWj, 2);

                            if (tempInvEn.Akhk_Abgang != 0)
                            {
                                // On a disposal, the disposal book value is the opening book value
                                // minus this year's depreciation. Example: 600 - 100 = 500.
                                tempInvEn.Buchwert_Abgang = StWertTemp - tempInvEn.Afa_Zugang;
                            }
                            // The depreciation movement value is this year's depreciation from
                            // column 8.
                            tempInvEn.Buchwert_Afa = tempInvEn.Afa_Zugang;

                            // NAfaVj takes the depreciation at year start from column 7, the same
                            // value as Afa_BeginnWj.
                            tempWG3.NAfaVj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(7).Replace("\"", ""));
                            tempWG3.StWertWjBeg = StWertTemp;
                            tempWG3.NAfaWjEnd = tempInvEn.Afa_EndeWj;

                            // Special depreciation from columns 12 and 13 is read only when column
                            // 13 of the master file has text.
                            if (tempWG3.SAfaArtText != "")
                            {
                                tempWG3.SAfaGes = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(12).Replace("\"", ""));
                                tempWG3.SAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(13).Replace("\"", ""));
                            }
                            // The first development line with the same ID is used, and the scan
                            // stops there.
                            break;
                        }
                    }

                    // Assets with neither an opening cost nor an addition this year are skipped.
                    // This covers assets with no development row.
                    if (tempWG3.AKHKBeginnWj == 0 && tempInvEn.Akhk_Zugang == 0) { continue; }

                    // These fixed values are written for every asset, whatever its depreciation
                    // type.
                    tempWG3.Restwert = 1;
                    tempWG3.UebDegLin = "1";
                    tempWG3.WirkGlAfaBetrag = "1";
                    tempWG3.Rundung = "1";
                    tempWG3.UstObjekt = "1";
                    tempInvEn.Buchungskreis = 0;
                    tempInvEn.Inventarnummer = tempWG3.Inventarnummer;
                    tempInvEn.Bezeichnung = tempWG3.InventarBezeichnung;
                    tempInvEn.FibuKonto = tempWG3.FibuKonto;
                    // Total and remaining useful life both take the full useful life from the
                    // master file.
                    tempInvEn.GesNd = tempWG3.NutzungsdauerMonate;
                    tempInvEn.GesRestNd = tempWG3.NutzungsdauerMonate;
                    tempInvEn.Akhk_Datum = tempWG3.AKHKDatum;
                    tempInvEn.Akhk_BeginnWj = tempWG3.AKHKBeginnWj;
                    tempInvEn.Akhk_EndeWj = tempWG3.AKHKEndeWj;
                    tempInvEn.Afa_Art = tempWG3.Afa_Art;
                    tempInvEn.UstObjekt = "1";

                    // The master and development records are added together, so the two lists stay
                    // in step for every asset that gets this far.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(tempWG3);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(tempInvEn);
                    //---------------------- Bewegung ----------------------
                    tempInvBew.Buchungskreis = 0;
                    tempInvBew.WgId = tempWG3.Inventarnummer;
                    tempInvBew.BewegKey = "1";
                    // The carry-forward is dated at the fiscal-year start with type "100". The
                    // text is stored with its own quotes.
                    tempInvBew.BewegDatum = faktoren.Wj_Beginn;
                    tempInvBew.BewegArtNr = "100";
                    tempInvBew.BewegArtText = "\"Vortrag\"";
                    tempInvBew.IntNrBeweg = "1";
                    tempInvBew.KzIntExt = "i";
                    tempInvBew.StWert = tempWG3.StWertWjBeg.ToString();
                    tempInvBew.AhkBetrag = tempWG3.AKHKBeginnWj.ToString();
                    // Depreciation carried forward is cost minus opening book value. Example: 1000
                    // - 600 = 400.
                    tempInvBew.NAfa = tempWG3.AKHKBeginnWj - tempWG3.StWertWjBeg;

                    // The carry-forward movement is only written for a non-zero cost.
                    if (Convert.ToDouble(tempInvBew.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(tempInvBew);
                    }

                }
                catch (Exception e)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + tempWG3.Inventarnummer + Environment.NewLine +
                                          "Bezeichnung: " + tempWG3.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() +
                                          Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine +
                                          Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine +
                                          Environment.NewLine + "Meldung: " + Environment.NewLine +
                                          e.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + e.Message,
                    "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        // OK on the dialog goes on with the next asset, and Cancel stops this
                        // step. The later asset steps still run.
                        case DialogResult.OK:
                            // OK and any other answer go on with the next asset. Only Cancel ends
                            // this step, and DatenEinlesen then runs the remaining asset steps.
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
        /// Writes one "Normal-AfA" movement per asset at fiscal year end. Its amount is development
        /// column 8.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // This step does not apply the "no cost and no addition" filter used in the master
            // step. Every asset line that reaches the end writes a depreciation movement.
            StringReader sReaderInventarstamm;
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Wirtschaftsguttabelle

                string[] split;
                Wirtschaftsgut tempWG3 = new Wirtschaftsgut();
                Inventarentwicklung tempInvEn = new Inventarentwicklung();
                InventarBewegung tempInvBew = new InventarBewegung();


                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;
                try
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }
                catch (Exception)
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }



                try
                {
                    tempWG3.Buchungskreis = 0;
                    tempWG3.WgId = split[1].Replace("\"", "");
                    tempWG3.Inventarnummer = split[1].Replace("\"", "");
                    tempWG3.InventarBezeichnung = split[2].Replace("\"", "");
                    tempWG3.AKHKDatum = split[4].Replace("\"", "");
                    // The acquisition date is adjusted as in the master step. The adjusted value
                    // is not written into this movement.
                    tempWG3.Afa_BeginnDatum = split[7].Replace("\"", "");

                    if (!string.IsNullOrEmpty(split[7].Replace("\"", "")))
                    {
                        if (Convert.ToDateTime(tempWG3.Afa_BeginnDatum) != Convert.ToDateTime(tempWG3.AKHKDatum))
                        {
                            tempWG3.AKHKDatum = tempWG3.Afa_BeginnDatum;
                        }
                    }

                    // A non-numeric useful life throws, and the asset is reported and skipped in
                    // this step only.
                    tempWG3.NutzungsdauerMonate = Convert.ToInt32(split[8].Replace("\"", ""));

                    // The same development match by ID, using only the columns needed for the
                    // depreciation movement.
                    for (int k = 0; k < listeOriginalAnlagenEntwicklung.Count; k++)
                    {
                        if (tempWG3.WgId == listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWG3.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(2).Replace("\"", ""));

                            tempInvEn.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(7).Replace("\"", ""));
                            tempInvEn.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));
                            tempInvEn.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(11).Replace("\"", ""));

                            // The book value at the start is computed as in the master step, e.g.
                            // 1000 - 400 = 600.
                            var StWertTemp = Math.Round(tempWG3.AKHKBeginnWj - tempInvEn.Afa_BeginnWj, 2);
                            tempWG3.StWertWjBeg = StWertTemp;

                            tempWG3.NAfaWjEnd = tempInvEn.Afa_EndeWj;
                            break;
                        }
                    }

                    // The base is the cost at year start, and the remaining life is the full
                    // useful life in months.
                    tempInvBew.Bmgl = tempWG3.AKHKBeginnWj.ToString();
                    tempInvBew.BmglRestNd = tempWG3.NutzungsdauerMonate.ToString();

                    tempInvBew.Buchungskreis = 0;
                    tempInvBew.WgId = tempWG3.Inventarnummer;
                    tempInvBew.BewegKey = "1";
                    // The depreciation is dated at the fiscal-year end with type "7000".
                    tempInvBew.BewegDatum = faktoren.Wj_Ende;
                    tempInvBew.BewegArtNr = "7000";
                    tempInvBew.BewegArtText = "\"Normal-Afa\"";
                    tempInvBew.IntNrBeweg = "1";
                    tempInvBew.KzIntExt = "i";
                    // Book value and cost stay empty, because this movement carries only
                    // depreciation.
                    tempInvBew.StWert = string.Empty;
                    tempInvBew.AhkBetrag = string.Empty;
                    // An asset with no development line gets 0 here, but its movement is still
                    // written.
                    tempInvBew.NAfa = tempInvEn.Afa_Zugang;

                    long konto_alt = Convert.ToInt64(split[3].Replace("\"", ""));
                    string[] kontensplit = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto_alt), faktoren.KrWechselAktiv).Split('.');
                    tempInvBew.KontoNrNeu = Convert.ToInt64(kontensplit[0]);

                    // The account is extended using the chart-change flag and the ledger
                    // multiplier.
                    tempInvBew.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(tempInvBew.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

                    // Written with no check on the amount, so every asset in the master file gets
                    // one depreciation movement, including those with zero depreciation.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(tempInvBew);
                }

                catch (Exception e)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + tempWG3.Inventarnummer + Environment.NewLine +
                                          "Bezeichnung: " + tempWG3.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() +
                                          Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine +
                                          Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine +
                                          Environment.NewLine + "Meldung: " + Environment.NewLine +
                                          e.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + e.Message,
                                           "Hinweis Bewegung Afa",
                                           MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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
        /// Writes a "Teilzugang" movement with the addition cost, dated at fiscal year start. It is
        /// only written when the addition is non-zero.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sReaderInventarstamm;
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Wirtschaftsguttabelle

                string[] split;
                Wirtschaftsgut tempWG3 = new Wirtschaftsgut();
                Inventarentwicklung tempInvEn = new Inventarentwicklung();
                InventarBewegung tempInvBew = new InventarBewegung();


                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;

                try
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }
                catch (Exception)
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }


                try
                {
                    tempWG3.Buchungskreis = 0;
                    tempWG3.WgId = split[1].Replace("\"", "");
                    tempWG3.Inventarnummer = split[1].Replace("\"", "");
                    tempWG3.InventarBezeichnung = split[2].Replace("\"", "");
                    tempWG3.AKHKDatum = split[4].Replace("\"", "");

                    for (int k = 0; k < listeOriginalAnlagenEntwicklung.Count; k++)
                    {
                        if (tempWG3.WgId == listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            // Only the columns needed for the addition are read: cost at start and
                            // end, depreciation at start, additions and depreciation at year end.
                            tempWG3.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(2).Replace("\"", ""));
                            tempWG3.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(6).Replace("\"", ""));
                            tempInvEn.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(7).Replace("\"", ""));

                            var AfaZugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));

                            if (tempWG3.AKHKBeginnWj == 0)
                            {
                                // Depreciation on the addition is only taken when the asset had no
                                // opening cost, meaning it was acquired this year.
                                tempInvEn.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));
                            }


                            tempInvEn.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(11).Replace("\"", ""));
                            // Column 3 holds the addition cost. It decides below whether a
                            // movement is written at all.
                            tempInvEn.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(3).Replace("\"", ""));

                            // The book value at the start is computed as in the other steps.
                            var StWertTemp = Math.Round(tempWG3.AKHKBeginnWj - tempInvEn.Afa_BeginnWj, 2);

                            tempWG3.StWertWjBeg = StWertTemp;
                            tempWG3.NAfaWjEnd = tempInvEn.Afa_EndeWj;
                            break;
                        }
                    }

                    tempInvBew.Buchungskreis = 0;
                    tempInvBew.WgId = tempWG3.Inventarnummer;
                    tempInvBew.BewegKey = "1";
                    // The addition is dated at the fiscal-year start, not at its actual date, with
                    // type "1300".
                    tempInvBew.BewegDatum = faktoren.Wj_Beginn;
                    tempInvBew.BewegArtNr = "1300";
                    tempInvBew.BewegArtText = "\"Teilzugang\"";
                    tempInvBew.IntNrBeweg = "1";
                    tempInvBew.KzIntExt = "i";
                    // The book value is fixed at "0" for an addition.
                    tempInvBew.StWert = "0";
                    tempInvBew.AhkBetrag = tempInvEn.Akhk_Zugang.ToString();
                    // Afa_Zugang stays 0 unless the asset had no opening cost. Example: an asset
                    // bought this year with depreciation 150 gets NAfa 150.
                    tempInvBew.NAfa = tempInvEn.Afa_Zugang;

                    long konto_alt = Convert.ToInt64(split[3].Replace("\"", ""));
                    string[] kontensplit = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto_alt), faktoren.KrWechselAktiv).Split('.');
                    tempInvBew.KontoNrNeu = Convert.ToInt64(kontensplit[0]);

                    tempInvBew.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(tempInvBew.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

                    // Example: addition 0 writes nothing. Addition 2500 writes the movement and
                    // increases the shared counter by one.
                    if (tempInvEn.Akhk_Zugang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(tempInvBew);
                        // Counts additions on the shared settings object, so the count builds up
                        // across calls.
                        faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;

                    }
                }


                catch (Exception e)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + tempWG3.Inventarnummer + Environment.NewLine +
                                          "Bezeichnung: " + tempWG3.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() +
                                          Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine +
                                          Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine +
                                          Environment.NewLine + "Meldung: " + Environment.NewLine +
                                          e.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + e.Message,
                                           "Hinweis Inventar-Zugang",
                                           MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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
        /// Writes a "Vollabgang" movement only for assets with a non-zero disposal cost.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sReaderInventarstamm;
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Wirtschaftsguttabelle

                string[] split;
                Wirtschaftsgut tempWG3 = new Wirtschaftsgut();
                Inventarentwicklung tempInvEn = new Inventarentwicklung();
                InventarBewegung tempInvBew = new InventarBewegung();


                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;

                try
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }
                catch (Exception)
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }



                try
                {
                    tempWG3.Buchungskreis = 0;
                    tempWG3.WgId = split[1].Replace("\"", "");
                    tempWG3.Inventarnummer = split[1].Replace("\"", "");
                    tempWG3.InventarBezeichnung = split[2].Replace("\"", "");
                    tempWG3.AKHKDatum = split[4].Replace("\"", "");
                    // Column 8 supplies this year's depreciation for the disposal values below. It
                    // stays 0 when the asset has no development line.
                    double AfaAbgang = 0;
                    for (int k = 0; k < listeOriginalAnlagenEntwicklung.Count; k++)
                    {
                        if (tempWG3.WgId == listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWG3.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(2).Replace("\"", ""));
                            tempWG3.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(6).Replace("\"", ""));
                            tempInvEn.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(7).Replace("\"", ""));
                            AfaAbgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));
                            // In this step the year-end depreciation is read from column 9, while
                            // the other asset steps read it from column 11.
                            tempInvEn.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(9).Replace("\"", ""));
                            // Column 4 supplies the disposal cost. The movement file below may
                            // replace it.
                            tempInvEn.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(4).Replace("\"", ""));

                            var StWertTemp = Math.Round(tempWG3.AKHKBeginnWj - tempInvEn.Afa_BeginnWj, 2);

                            tempWG3.StWertWjBeg = StWertTemp;
                            tempWG3.NAfaWjEnd = tempInvEn.Afa_EndeWj;
                            break;
                        }
                    }

                    // The movement file is matched by column 1. Only the first row with the same
                    // ID is considered.
                    for (int k = 0; k < listeOriginalAnlagenBewegung.Count; k++)
                    {
                        if (tempWG3.WgId == listeOriginalAnlagenBewegung[k].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            // A movement row with an empty date ends the search. The disposal cost
                            // then stays as read from development column 4 and the date stays
                            // empty.
                            if (listeOriginalAnlagenBewegung[k].Split(';').ElementAt(2).Replace("\"", "") == string.Empty) { break; }
                            // The disposal cost from movement column 12 is negated and replaces
                            // the development value.
                            tempInvEn.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenBewegung[k].Split(';').ElementAt(12).Replace("\"", "")) * -1;
                            // Column 2 supplies the disposal date. Without a matching movement
                            // row, the date stays empty.
                            tempInvBew.BewegDatum = listeOriginalAnlagenBewegung[k].Split(';').ElementAt(2).Replace("\"", "");
                            break;
                        }
                    }

                    tempInvBew.Buchungskreis = 0;
                    tempInvBew.WgId = tempWG3.Inventarnummer;
                    tempInvBew.BewegKey = "1";
                    tempInvBew.BewegDatum = tempInvBew.BewegDatum;
                    tempInvBew.BewegArtNr = "4100";
                    tempInvBew.BewegArtText = "\"Vollabgang\"";
                    tempInvBew.IntNrBeweg = "1";
                    // Marked "e", while every other asset movement is marked "i".
                    tempInvBew.KzIntExt = "e";
                    // Example: opening book value 600 and disposal depreciation 100 give a
                    // remaining value of 500. The depreciation total is 100 + opening
                    // depreciation.
                    tempInvBew.StWert = (tempWG3.StWertWjBeg - AfaAbgang).ToString();
                    tempInvBew.AhkBetrag = tempInvEn.Akhk_Abgang.ToString();
                    // Example: depreciation 100 this year plus 400 at year start gives 500.
                    tempInvBew.NAfa = AfaAbgang + tempInvEn.Afa_BeginnWj;

                    long konto_alt = Convert.ToInt64(split[3].Replace("\"", ""));
                    string[] kontensplit = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto_alt), faktoren.KrWechselAktiv).Split('.');
                    tempInvBew.KontoNrNeu = Convert.ToInt64(kontensplit[0]);

                    tempInvBew.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(tempInvBew.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

                    // Example: an asset with disposal cost 0 writes no movement. One with a
                    // disposal of 800 writes it and increases the shared counter.
                    if (tempInvEn.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(tempInvBew);
                        faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                    }
                }

                catch (Exception e)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + tempWG3.Inventarnummer + Environment.NewLine +
                                          "Bezeichnung: " + tempWG3.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() +
                                          Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine +
                                          Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine +
                                          Environment.NewLine + "Meldung: " + Environment.NewLine +
                                          Environment.NewLine + e.Message,
                                           "Hinweis Inventar-Abgang",
                                           MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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
        /// Writes the closing movement at fiscal year end. It is "8100" with zero values when
        /// development column 4 (disposal) is non-zero, otherwise "8000" with the totals.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sReaderInventarstamm;
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Wirtschaftsguttabelle

                string[] split;
                Wirtschaftsgut tempWG3 = new Wirtschaftsgut();
                Inventarentwicklung tempInvEn = new Inventarentwicklung();
                InventarBewegung tempInvBew = new InventarBewegung();


                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;
                try
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }
                catch (Exception)
                {
                    sReaderInventarstamm = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sReaderInventarstamm);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    split = tfp.ReadFields();
                    tfp.Dispose();
                    sReaderInventarstamm.Dispose();
                    sReaderInventarstamm = null;
                }


                try
                {
                    tempWG3.Buchungskreis = 0;
                    tempWG3.WgId = split[1].Replace("\"", "");
                    tempWG3.Inventarnummer = split[1].Replace("\"", "");
                    tempWG3.InventarBezeichnung = split[2].Replace("\"", "");
                    tempWG3.AKHKDatum = split[4].Replace("\"", "");

                    for (int k = 0; k < listeOriginalAnlagenEntwicklung.Count; k++)
                    {
                        if (tempWG3.WgId == listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            // Only the columns needed for the closing totals are read.
                            tempWG3.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(2).Replace("\"", ""));

                            tempInvEn.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(7).Replace("\"", ""));
                            tempInvEn.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(8).Replace("\"", ""));

                            tempInvEn.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(11).Replace("\"", ""));

                            // The book value at the start is computed as in the other steps.
                            var StWertTemp = Math.Round(tempWG3.AKHKBeginnWj - tempInvEn.Afa_BeginnWj, 2);

                            tempWG3.StWertWjBeg = StWertTemp;
                            tempWG3.NAfaWjEnd = tempInvEn.Afa_EndeWj;

                            // Column 4 is the disposal cost. A non-zero value marks the asset as
                            // disposed, and its closing totals are written as zeros.
                            if (Convert.ToDouble(listeOriginalAnlagenEntwicklung[k].Split(';').ElementAt(4).Replace("\"", "")) != 0)
                            {
                                tempInvBew.BewegArtNr = "8100";
                                tempInvBew.BewegArtText = "\"Abgang\"";
                                tempInvBew.StWert = "0";
                                tempInvBew.AhkBetrag = "0";
                                tempInvBew.NAfa = 0;
                                // The disposal branch sets FoerderErst to "0", while the totals
                                // branch sets it to empty.
                                tempInvBew.FoerderErst = "0";
                                break;
                            }
                            else
                            {
                                tempInvBew.BewegArtNr = "8000";
                                tempInvBew.BewegArtText = "\"Summe\"";
                                // Example: opening book value 600 minus this year's depreciation
                                // 100 gives 500.
                                tempInvBew.StWert = (tempWG3.StWertWjBeg - tempInvEn.Afa_Zugang).ToString();
                                // The cost written is the cost at year start, not the cost at year
                                // end.
                                tempInvBew.AhkBetrag = tempWG3.AKHKBeginnWj.ToString();
                                // NAfa takes the accumulated depreciation at year end from column
                                // 11. Example: 400 at the start plus 100 this year gives 500, when
                                // the file is consistent.
                                tempInvBew.NAfa = tempWG3.NAfaWjEnd;
                                tempInvBew.SAfa = 0;
                                tempInvBew.FoerderErst = string.Empty;
                            }
                            break;
                        }
                    }

                    tempInvBew.Buchungskreis = 0;
                    tempInvBew.WgId = tempWG3.Inventarnummer;
                    tempInvBew.BewegKey = "1";
                    // The closing movement is dated at the fiscal-year end.
                    tempInvBew.BewegDatum = faktoren.Wj_Ende;
                    tempInvBew.IntNrBeweg = "1";
                    tempInvBew.KzIntExt = "i";

                    // An asset with no development row still gets a movement here, but with empty
                    // type fields.
                    long konto_alt = Convert.ToInt64(split[3].Replace("\"", ""));
                    string[] kontensplit = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto_alt), faktoren.KrWechselAktiv).Split('.');
                    tempInvBew.KontoNrNeu = Convert.ToInt64(kontensplit[0]);

                    tempInvBew.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(tempInvBew.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                    // Every asset whose account converts gets one closing movement, whether or not
                    // it was skipped in the master step.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(tempInvBew);
                }

                catch (Exception e)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + tempWG3.Inventarnummer + Environment.NewLine +
                                          "Bezeichnung: " + tempWG3.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() +
                                          Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine +
                                          Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine +
                                          Environment.NewLine + "Meldung: " + Environment.NewLine +
                                          e.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + e.Message,
                                           "Hinweis Bewegung-Summe",
                                           MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        // As in the other asset steps, OK or any other answer go on with the next
                        // asset, and only Cancel ends this step.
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
    }
}
