/*
 * Recognises an export folder by the files it contains, builds the client's master data,
 * fiscal-year bounds and account-number lengths from it, and later imports ledger accounts,
 * customers, suppliers and postings into the lists of a ThirdPartyProvidersImport. CanConvert and
 * SetControls decide whether this provider applies. MandantenstammAusWirtschaftsjahr fills one
 * Mandantenstamm from betrieb*.csv, index.xml, sachkonten.csv, kunden.csv and lieferanten.csv.
 * DatenEinlesen then finds the CSV files under faktoren.Path_Import and runs the four row
 * importers in a fixed order. Those importers take fiscal-year dates, client number and account
 * ranges from Faktoren, and send bad or out-of-range rows to hint lists, skip them, or stop early
 * depending on a dialog answer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most members are fixed answers describing which import options apply to this provider; only
    /// the methods further down read any files.
    /// </summary>
    public class HscFinanzPlus : IThirdPartyProvider
    {

        /// <summary>
        /// Constant value, independent of any input.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        /// <summary>
        /// These three settable flags are only stored; nothing in this class reads them.
        /// </summary>
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// The getters from here on return constants, so every export gets the same options: ledger
        /// accounts, customers, suppliers, postings and the client are checked, while the client
        /// option, open-item lists, balance lists, assets, documents and prefixes are disabled or
        /// off.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }

        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }

        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }

        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }

        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }

        public bool chk_OpListen_Checked
        {
            get { return false; }
        }

        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }

        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Enabled
        {
            get { return false; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return false; }
        }

        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        /// <summary>
        /// True here, matching the three free fields that Kontenblaetter fills on each posting.
        /// </summary>
        public bool FreieFelder
        {
            get { return true; }
        }

        public bool skipKonten_Standard
        {
            get { return true; }
        }

        public bool Praefix_Freischalten
        {
            get { return false; }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get { return false; }
        }

        /// <summary>
        /// Both prefix values are zero, consistent with every prefix option being off.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }

        /// <summary>
        /// ToString is not overridden in this class, so this yields the namespace-qualified type
        /// name; the callers below apply Split('.').Last() to keep only the class name.
        /// </summary>
        public string NameDerKlasse
        {
            get { return ToString(); }
        }


        /// <summary>
        /// Windows code page 1252 decodes every CSV read in this class; the setter lets a caller
        /// change it before reading. index.xml goes through XmlDocument.Load and does not use this
        /// value.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);


        /// <summary>
        /// Returns true only when the given paths together contain names that, lowercased, include
        /// all four marker strings. Matching is by substring, so one file can set several flags and
        /// a name such as x_buchungen.csv also counts. An empty list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            const string BetriebFile = "betrieb";
            const string BuchungenFile = "buchungen.csv";
            const string SachkontenFile = "sachkonten.csv";
            const string IndexFile = "index.xml";
            var betriebGefunden = false;
            var buchungenGefunden = false;
            var sachkontenGefunden = false;
            var indexGefunden = false;
            foreach (var datei in FremdanbieterInfos)
            {
                // FileInfo only parses the path for its Name, so the file does not have to exist.
                var Datei = new System.IO.FileInfo(datei);
                if (Datei.Name.ToLower().Contains(BetriebFile))
                {
                    betriebGefunden = true;
                }
                if (Datei.Name.ToLower().Contains(BuchungenFile))
                {
                    buchungenGefunden = true;
                }
                if (Datei.Name.ToLower().Contains(SachkontenFile))
                {
                    sachkontenGefunden = true;
                }
                if (Datei.Name.ToLower().Contains(IndexFile))
                {
                    indexGefunden = true;
                }
            }
            // All four flags must be set; their order in the expression has no effect.
            return buchungenGefunden && betriebGefunden && sachkontenGefunden && indexGefunden;
        }

        /// <summary>
        /// The single provider name this class answers to; SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "HSC-FinanzPlus" };
        }


        /// <summary>
        /// True only when ProviderName equals an embedded name exactly, case included; any other
        /// value, null among them, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var result = false;
            foreach (var provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Builds one Mandantenstamm for the export under PathZeitraum and returns it in a one-item
        /// list. In manual mode the Analyse check decides whether reading goes on, while automatic
        /// mode always proceeds. The steps then run in order: client data from betrieb*.csv,
        /// fiscal-year bounds from index.xml, key ledger accounts from sachkonten.csv, and account
        /// lengths from kunden.csv and lieferanten.csv. The faktoren argument is not used.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var wj = new Analyse();
            var Objektname = new List<Mandantenstamm>();
            // This single object collects every result and is the only item ever placed in the
            // returned list.
            var Mandantenstamm = new Mandantenstamm();
            if (ErkennungArt == "manuell")
            {
                wj.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
            }
            else
            {
                Mandantenstamm.Result = true;
            }
            // When the manual check fails and ErrorResult answers OK, the caller gets the object
            // with an empty client number. For any other answer, control falls through to the
            // length flags near the end with nothing read.
            if (!Mandantenstamm.Result)
            {
                if (wj.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Objektname.Add(Mandantenstamm);
                    return Objektname;
                }
            }
            else
            {
                var JahrAnzahlpath = new List<string>();
                // Counted recursively with a broad pattern. More than one match is reported
                // through Error_AnzahlJahre_Result and rejected with Result false and an empty
                // client number before anything is read. Zero matches let reading continue without
                // client data.
                JahrAnzahlpath = System.IO.Directory.EnumerateFiles(PathZeitraum, "betrieb*.*", System.IO.SearchOption.AllDirectories).ToList();
                if (JahrAnzahlpath.Count > 1)
                {
                    Mandantenstamm.Error_AnzahlJahre_Result(JahrAnzahlpath.Count, NameDerKlasse.Split('.').Last()).ToString();
                    JahrAnzahlpath.Clear();
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Mandantenstamm.Result = false;
                    Objektname.Add(Mandantenstamm);
                    return Objektname;
                }
                try
                {
                    foreach (string pathBetrieb in System.IO.Directory.EnumerateFiles(PathZeitraum, "betrieb*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        var filepathBetrieb = new System.IO.FileInfo(pathBetrieb);
                        var pathBetriebInfo = filepathBetrieb.Name.ToLower();
                        var pathFibu = filepathBetrieb.FullName;
                        try
                        {
                            // Every line writes the same fields, so with several lines the last
                            // one wins. A line with fewer than twelve fields throws, and the
                            // message box reports it while the values set by earlier lines stay.
                            var StammdatenMandant = System.IO.File.ReadAllLines(pathFibu, encoding).ToList();
                            for (var i = 0; i < StammdatenMandant.Count; i++)
                            {
                                var StammdatenMandantSplitt = StammdatenMandant[i].Split(';');
                                // Columns used: 2 and 0 for the two name lines, 5 to 9 for street,
                                // postcode, town, tax office number and tax number, and 11 for the
                                // VAT ID. Quoting is removed by deleting every double-quote
                                // character.
                                Mandantenstamm.Name1 = StammdatenMandantSplitt[2].Replace("\"", "");
                                Mandantenstamm.Name2 = StammdatenMandantSplitt[0].Replace("\"", "");
                                Mandantenstamm.Strasse = StammdatenMandantSplitt[5].Replace("\"", "");
                                Mandantenstamm.Plz = StammdatenMandantSplitt[6].Replace("\"", "");
                                Mandantenstamm.Ort = StammdatenMandantSplitt[7].Replace("\"", "");
                                Mandantenstamm.FinanzamtNummer = StammdatenMandantSplitt[8].Replace("\"", "");
                                Mandantenstamm.SteuerNummer = StammdatenMandantSplitt[9].Replace("\"", "");
                                Mandantenstamm.UstID = StammdatenMandantSplitt[11].Replace("\"", "");
                                // Stores the folder holding the betrieb file and the bare class
                                // name (see NameDerKlasse).
                                Mandantenstamm.PathOriginalFibu = filepathBetrieb.DirectoryName;
                                Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                try
                {
                    foreach (string pathIndexXml in System.IO.Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        var ListZahlungsweise = new List<string>();
                        var xmlDoc = new XmlDocument();
                        try
                        {
                            // Each DataSupplier element's inner XML has every slash removed, which
                            // turns closing tags into copies of the opening tags. If the children
                            // are Name, Location and Comment in that order, splitting on the three
                            // tags gives empty, name, empty, location, empty, comment, empty, so
                            // piece 5 is the Comment text. Its space-separated words 8 and 10 are
                            // read as start and end dates.
                            xmlDoc.Load(pathIndexXml);
                            var ElementsDatensatz = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                            for (int i = 0, loopTo = ElementsDatensatz.Count - 1; i <= loopTo; i++)
                                ListZahlungsweise.Add(ElementsDatensatz[i].InnerXml.Replace("/", ""));
                            for (int i = 0, loopTo1 = ListZahlungsweise.Count - 1; i <= loopTo1; i++)
                            {
                                string[] DataSupplier = { "<Name>", "<Location>", "<Comment>" };
                                var StammdatenMandant = ListZahlungsweise[i].Split(DataSupplier, StringSplitOptions.None)[5].Split(' ');
                                // A token of the form day.month.year splits into its three parts;
                                // a token with fewer than two dots throws, and the message box
                                // names the faulty index.xml.
                                var wjBeginn = StammdatenMandant[8].Split('.');
                                Mandantenstamm.WjBeginnTag = wjBeginn[0];
                                Mandantenstamm.WjBeginnMonat = wjBeginn[1];
                                Mandantenstamm.WjBeginnJahr = wjBeginn[2];
                                // Jahr takes the start year. With several DataSupplier elements or
                                // index files, the last one read wins.
                                Mandantenstamm.Jahr = Mandantenstamm.WjBeginnJahr;
                                Mandantenstamm.WjBeginn = Mandantenstamm.WjBeginnTag + "." + Mandantenstamm.WjBeginnMonat + "." + Mandantenstamm.WjBeginnJahr;
                                var UmsatzWjEnde = StammdatenMandant[10].Split('.');
                                Mandantenstamm.WjEndeTag = UmsatzWjEnde[0];
                                Mandantenstamm.WjEndeMonat = UmsatzWjEnde[1];
                                Mandantenstamm.WjEndeJahr = UmsatzWjEnde[2];
                                Mandantenstamm.WjEnde = Mandantenstamm.WjEndeTag + "." + Mandantenstamm.WjEndeMonat + "." + Mandantenstamm.WjEndeJahr;
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Fehlerhafte index.xml", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception e)
                {
                }
                try
                {
                    var ermittelnSachkontenListe = new List<string>();
                    var ermittelnSachkontenListeErsatzListe = new List<string>();
                    var ermittelnKreditorenListe = new List<string>();
                    var ermittelnKreditorenListeErsatzListe = new List<string>();
                    var ermittelnDebitorenListe = new List<string>();
                    var ermittelnDebitorenListeErsatzListe = new List<string>();
                    var Personenkonten = new List<int>();
                    var Debitoren = new List<int>();
                    var Kreditoren = new List<int>();
                    // Only the first sachkonten.csv found is read.
                    ermittelnSachkontenListe = System.IO.Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (ermittelnSachkontenListe.Count > 0)
                    {
                        // Column 1 holds the account name and column 0 the number. For each search
                        // prefix, the first row whose lowercased name starts with it wins, and its
                        // number is reparsed as Int64 so leading zeros drop, e.g. 00420 becomes
                        // 420. A prefix with no match leaves an empty string. A non-numeric number
                        // throws, which abandons this whole block, length detection included.
                        var SplittungPunkt = 1;
                        var i = 0;
                        var eintragBank = string.Empty;
                        var eintragForderungenausLuL = string.Empty;
                        var eintragGeldtransit = string.Empty;
                        var eintragKasse = string.Empty;
                        var eintragEDV = string.Empty;
                        var eintragSaldenvortraege = string.Empty;
                        var eintragVerbindlichkeitenausLuL = string.Empty;
                        ermittelnSachkontenListeErsatzListe = System.IO.File.ReadAllLines(ermittelnSachkontenListe[0], encoding).ToList();
                        for (int j = 0, loopTo = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                eintragBank = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragBank = Convert.ToString(Convert.ToInt64(eintragBank));
                                break;
                            }
                        }
                        for (int j = 0, loopTo1 = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo1; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                eintragForderungenausLuL = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragForderungenausLuL = Convert.ToString(Convert.ToInt64(eintragForderungenausLuL));
                                break;
                            }
                        }
                        for (int j = 0, loopTo2 = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo2; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                eintragGeldtransit = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragGeldtransit = Convert.ToString(Convert.ToInt64(eintragGeldtransit));
                                break;
                            }
                        }
                        for (int j = 0, loopTo3 = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo3; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                eintragKasse = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragKasse = Convert.ToString(Convert.ToInt64(eintragKasse));
                                break;
                            }
                        }
                        for (int j = 0, loopTo4 = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo4; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                eintragEDV = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragEDV = Convert.ToString(Convert.ToInt64(eintragEDV));
                                break;
                            }
                        }
                        for (int j = 0, loopTo5 = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo5; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                eintragSaldenvortraege = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragSaldenvortraege = Convert.ToString(Convert.ToInt64(eintragSaldenvortraege));
                                break;
                            }
                        }
                        for (int j = 0, loopTo6 = ermittelnSachkontenListeErsatzListe.Count - 1; j <= loopTo6; j++)
                        {
                            if (ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(SplittungPunkt).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                eintragVerbindlichkeitenausLuL = ermittelnSachkontenListeErsatzListe[j].Split(';').ElementAt(i).Replace("\"", string.Empty);
                                eintragVerbindlichkeitenausLuL = Convert.ToString(Convert.ToInt64(eintragVerbindlichkeitenausLuL));
                                break;
                            }
                        }
                        // The seven found numbers go to SkrParameter together with the object they
                        // belong to; unmatched prefixes arrive as empty strings.
                        Mandantenstamm.SkrParameter(Mandantenstamm, eintragBank, eintragForderungenausLuL, eintragGeldtransit, eintragKasse, eintragEDV, eintragSaldenvortraege, eintragVerbindlichkeitenausLuL);
                    }
                    // For each line of each person file, the first column's length is added once
                    // to that file's own list and once to Personenkonten. A value that parses as a
                    // number is rewritten through double, dropping leading zeros, so 010001 counts
                    // as length 5; other values keep their raw length. Only the first file found
                    // of each name is read.
                    ermittelnKreditorenListe = System.IO.Directory.EnumerateFiles(PathZeitraum, "kunden.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (ermittelnKreditorenListe.Count > 0)
                    {
                        ermittelnKreditorenListeErsatzListe = System.IO.File.ReadAllLines(ermittelnKreditorenListe[0], encoding).ToList();
                        foreach (var eintragKreditoren in ermittelnKreditorenListeErsatzListe)
                        {
                            var konto = eintragKreditoren.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            if (double.TryParse(konto, out var value))
                                konto = value.ToString();
                            Kreditoren.Add(konto.Length);
                            Personenkonten.Add(konto.Length);
                        }
                    }
                    ermittelnDebitorenListe = System.IO.Directory.EnumerateFiles(PathZeitraum, "lieferanten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (ermittelnDebitorenListe.Count > 0)
                    {
                        ermittelnDebitorenListeErsatzListe = System.IO.File.ReadAllLines(ermittelnDebitorenListe[0], encoding).ToList();
                        foreach (var eintragDdebitoren in ermittelnDebitorenListeErsatzListe)
                        {
                            var konto = eintragDdebitoren.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            if (double.TryParse(konto, out var value))
                                konto = value.ToString();
                            Debitoren.Add(konto.Length);
                            Personenkonten.Add(konto.Length);
                        }
                    }
                    // Personen_Laengen gets the three length lists. If Result is false afterwards,
                    // the caller receives the object with an empty client number and nothing
                    // further runs.
                    Mandantenstamm.Personen_Laengen(Mandantenstamm, Kreditoren, Debitoren, Personenkonten);
                    if (!Mandantenstamm.Result)
                    {
                        Mandantenstamm.Mandantennummer = string.Empty;
                        Objektname.Add(Mandantenstamm);
                        return Objektname;
                    }
                    Kreditoren.Clear();
                    Debitoren.Clear();
                    Personenkonten.Clear();
                    ermittelnDebitorenListe.Clear();
                    ermittelnDebitorenListeErsatzListe.Clear();
                    ermittelnKreditorenListe.Clear();
                    ermittelnKreditorenListeErsatzListe.Clear();
                    ermittelnSachkontenListe.Clear();
                    ermittelnSachkontenListeErsatzListe.Clear();
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            // Set only when an earlier step filled the length, marking that length as detected.
            if (!string.IsNullOrEmpty(Mandantenstamm.LaengeSachkonten))
            {
                Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (!string.IsNullOrEmpty(Mandantenstamm.LaengePersonenkonten))
            {
                Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }
            var Mandant2CSV = new List<string>();
            // A dtb_mandant2.csv anywhere under the folder is passed, with all paths found, to
            // MandantenstammGespeichert after all detection has run.
            Mandant2CSV = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (Mandant2CSV.Count > 0)
            {
                Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, Mandant2CSV);
            }
            Objektname.Add(Mandantenstamm);
            return Objektname;
        }

        /// <summary>
        /// Finds the four CSV files under faktoren.Path_Import by exact lowercase file name,
        /// keeping a path only when the matching Chk_ option is set. If a name occurs in several
        /// folders, the last one enumerated is used. The importers then run in a fixed order
        /// (ledger accounts, customers, suppliers, postings), each adding to the lists of
        /// thirdPartyProvidersImport. kontenrahmen_Neu is not used.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string path_buchungen = string.Empty;
            string path_debitoren = string.Empty;
            string path_kreditoren = string.Empty;
            string path_sachkonten = string.Empty;
            foreach (var pathcsv in System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                var pathRegionen = new System.IO.FileInfo(pathcsv);
                var csvdir = pathRegionen.Name.ToLower();
                if (csvdir.Equals("buchungen.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_buchungen = pathRegionen.FullName;
                    }
                }
                else if (csvdir.Equals("kunden.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_debitoren = pathRegionen.FullName;
                    }
                }
                else if (csvdir.Equals("lieferanten.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_kreditoren = pathRegionen.FullName;
                    }
                }
                else if (csvdir.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_sachkonten = pathRegionen.FullName;
                    }
                }
            }
            // An empty path means the file was not found or its option is off, and that importer
            // is skipped.
            if (!string.IsNullOrEmpty(path_sachkonten))
            {
                Sachkonten(path_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_debitoren))
            {
                Debitoren(path_debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kreditoren))
            {
                Kreditoren(path_kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_buchungen))
            {
                Kontenblaetter(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }


        /// <summary>
        /// Turns each row of kunden.csv into a Personenkonto, appends it to ListeStammDebitoren,
        /// and then sorts that list by numeric account. Rows whose mapped account is not numeric
        /// are marked Abgelehnt and listed as hints, or dropped silently when
        /// faktoren.KrWechselAktiv is set.
        /// </summary>
        void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> DatenDebitoren = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int AktuelleZeile = 0;
            foreach (string[] split in DatenDebitoren)
            {
                AktuelleZeile++;
                Personenkonto StammDebitoren = new Personenkonto();
                try
                {
                    StammDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    StammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Numeric values lose leading zeros through double before
                    // Konverter_Konto_Personenkonten maps them, e.g. 010001 becomes 10001.
                    StammDebitoren.AltKonto = split[0].Replace("\"", "");
                    if (double.TryParse(StammDebitoren.AltKonto, out var wert)) StammDebitoren.AltKonto = wert.ToString();
                    StammDebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammDebitoren.AltKonto, faktoren.KrWechselAktiv);
                    if (!double.TryParse(StammDebitoren.KONTO, out var Zahl))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            StammDebitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammDebitoren);
                            continue;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    // The multiplier applies only above 1, e.g. 10001 times 10 gives 100010. The
                    // product must then lie within the customer range of faktoren.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        StammDebitoren.KONTO = Convert.ToString(Convert.ToInt64(StammDebitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    // On an out-of-range account, OK on the dialog records the row as a hint and
                    // moves on. Any other answer ends the import here without the sort below,
                    // leaving the list in file order.
                    if (Convert.ToInt64(StammDebitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren | Convert.ToInt64(StammDebitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (StammDebitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammDebitoren);
                            continue;
                        }
                        else return;
                    }
                    // Column 2 supplies both names; columns 5 to 9 give street, country, postcode,
                    // town and VERDICHTKONTO; column 11 gives the VAT ID. A row with fewer than
                    // twelve fields throws and goes to ErrorResult.
                    StammDebitoren.KURZBEZ = split[2].Replace("\"", "");
                    StammDebitoren.BEZEICHNUNG = split[2].Replace("\"", "");
                    StammDebitoren.STRASSE = split[5].Replace("\"", "");
                    StammDebitoren.LAND = split[6].Replace("\"", "");
                    // Only a country value of exactly two characters is also stored as ISO code.
                    if (split[6].Replace("\"", "").Length == 2)
                    {
                        StammDebitoren.LandIsoCode = split[6].Replace("\"", "");
                    }
                    StammDebitoren.PLZ = split[7].Replace("\"", "");
                    StammDebitoren.ORT = split[8].Replace("\"", "");
                    StammDebitoren.VERDICHTKONTO = split[9].Replace("\"", "");
                    StammDebitoren.USTID = split[11].Replace("\"", "");
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(StammDebitoren);
                }
                catch (Exception e)
                {
                    // ErrorResult receives the 1-based row number. OK skips the row; anything else
                    // ends the import unsorted.
                    if (StammDebitoren.ErrorResult(e, AktuelleZeile).ToString() == "OK")
                        continue;
                    else return;
                }
            }
            DatenDebitoren.Clear();
            // OrderBy is deferred, so a KONTO that does not convert to Int64 throws at ToList and
            // the list is left unchanged. There is no catch here, so that exception reaches the
            // caller.
            var StammDebitorenOrder = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            thirdPartyProvidersImport.ListeStammDebitoren = StammDebitorenOrder.ToList();

        }


        /// <summary>
        /// Handles rows the same way as Debitoren, but for lieferanten.csv, with the supplier range
        /// of faktoren and ListeStammKreditoren as the target.
        /// </summary>
        void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> DatenKreditoren = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int AktuelleZeile = 0;
            foreach (string[] split in DatenKreditoren)
            {
                AktuelleZeile++;
                Personenkonto StammKreditoren = new Personenkonto();
                try
                {
                    StammKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    StammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    StammKreditoren.AltKonto = split[0].Replace("\"", "");
                    if (double.TryParse(StammKreditoren.AltKonto, out var wert)) StammKreditoren.AltKonto = wert.ToString();
                    StammKreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammKreditoren.AltKonto, faktoren.KrWechselAktiv);
                    if (!double.TryParse(StammKreditoren.KONTO, out var Zahl))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            StammKreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammKreditoren);
                            continue;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    // Multiplied only above 1, then checked against Neu_Skr_Von_Kreditoren to
                    // Neu_Skr_Bis_Kreditoren; a dialog answer other than OK ends the import
                    // unsorted.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        StammKreditoren.KONTO = Convert.ToString(Convert.ToInt64(StammKreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    if (Convert.ToInt64(StammKreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren | Convert.ToInt64(StammKreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (StammKreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammKreditoren);
                            continue;
                        }
                        else return;
                    }
                    StammKreditoren.KURZBEZ = split[2].Replace("\"", "");
                    StammKreditoren.BEZEICHNUNG = split[2].Replace("\"", "");
                    StammKreditoren.STRASSE = split[5].Replace("\"", "");
                    StammKreditoren.LAND = split[6].Replace("\"", "");
                    if (split[6].Replace("\"", "").Length == 2)
                    {
                        StammKreditoren.LandIsoCode = split[6].Replace("\"", "");
                    }
                    StammKreditoren.PLZ = split[7].Replace("\"", "");
                    StammKreditoren.ORT = split[8].Replace("\"", "");
                    StammKreditoren.VERDICHTKONTO = split[9].Replace("\"", "");
                    StammKreditoren.USTID = split[11].Replace("\"", "");
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(StammKreditoren);
                }
                catch (Exception e)
                {
                    if (StammKreditoren.ErrorResult(e, AktuelleZeile).ToString() == "OK")
                        continue;
                    else return;
                }
            }
            DatenKreditoren.Clear();
            // Sorted numerically. Because OrderBy is deferred, a non-numeric KONTO throws at
            // ToList and the list stays as filled.
            var StammKreditorenOrder = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
            thirdPartyProvidersImport.ListeStammKreditoren = StammKreditorenOrder.ToList();
        }


        /// <summary>
        /// Reads each row of sachkonten.csv into a Sachkonto, splits dotted numbers into a main
        /// account and an Unterkonto, and adds them to the two lists of thirdPartyProvidersImport,
        /// which are then sorted numerically.
        /// </summary>
        void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> DatenSachkonten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int AktuelleZeile = 0;
            foreach (string[] split in DatenSachkonten)
            {
                AktuelleZeile++;
                Sachkonto StammSachkonten = new Sachkonto();
                Unterkonto StammUnterkonten = new Unterkonto();
                try
                {
                    StammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    StammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Unlike the person accounts, the raw number goes through Int64 first, so any
                    // non-numeric value throws and is handled by ErrorResult; 00420 becomes 420.
                    StammSachkonten.AltKonto = Convert.ToInt64(split[0].Replace("\"", "")).ToString();
                    if (double.TryParse(StammSachkonten.AltKonto, out var wert)) StammSachkonten.AltKonto = wert.ToString();
                    StammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(StammSachkonten.AltKonto, faktoren.KrWechselAktiv);
                    // A mapped account that is not numeric becomes a hint only when no chart
                    // change is active; with KrWechselAktiv set, it is dropped silently.
                    if (!double.TryParse(StammSachkonten.KONTO, out var Zahl))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            StammSachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(StammSachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }
                    // Column 1 is the name, used as both short and long description.
                    StammSachkonten.KURZBEZ = split[1].Replace("\"", "");
                    StammSachkonten.BEZEICHNUNG = split[1].Replace("\"", "");
                    // A mapped number such as 420.5 is split at the dot: 420 stays as KONTO, while
                    // 5, the name and 420 go to the Unterkonto, and the main account loses its
                    // names. Parts after a second dot are ignored.
                    var SplittungUnterkonto = StammSachkonten.KONTO.Split('.');
                    if (SplittungUnterkonto.Length > 1)
                    {
                        StammSachkonten.KONTO = SplittungUnterkonto[0];
                        StammUnterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, SplittungUnterkonto[1], StammSachkonten.BEZEICHNUNG, SplittungUnterkonto[0]);
                        StammSachkonten.KURZBEZ = "";
                        StammSachkonten.BEZEICHNUNG = "";
                    }
                    if (double.TryParse(StammSachkonten.KONTO, out var zahl_sachkonten))
                    {
                        // Number widening runs only on a numeric KONTO. The resulting value is
                        // compared with Neu_Skr_Bis_Sachkonten, and anything higher is dropped
                        // without a hint.
                        StammSachkonten.Sachkonto_Nummern_Erweitern(StammSachkonten, faktoren);
                    }
                    if (Convert.ToInt64(StammSachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        continue;
                    }
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(StammSachkonten);
                    // The Unterkonto is kept only when its SATZARTUKTO is UK and its main account
                    // passed the range check above.
                    if (StammUnterkonten.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(StammUnterkonten);
                    }
                }
                catch (Exception e)
                {
                    if (StammSachkonten.ErrorResult(e, AktuelleZeile).ToString() == "OK")
                        continue;
                    else return;
                }
            }
            DatenSachkonten.Clear();
            // Both sorts are deferred until ToList. A non-numeric KONTO shows a message and leaves
            // that list unsorted; if the first sort fails, the second list stays unsorted too.
            try
            {
                var SortierungMandant = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = SortierungMandant.ToList();
                var SortierungUnterkonto = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = SortierungUnterkonto.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }


        void Kontenblaetter(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> DatenBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int AktuelleZeile = 0;
            foreach (string[] split in DatenBuchungen)
            {
                AktuelleZeile++;
                Buchung Buchungen = new Buchung();
                Unterkonto StammUnterkonten = new Unterkonto();
                try
                {
                    Buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchungen.BUCHUNGSKREIS = 0;
                    // Column 7 is the document date. It is clamped into the fiscal year of
                    // faktoren: a date before Wj_Beginn posts on Wj_Beginn and one after Wj_Ende
                    // posts on Wj_Ende, while BELEGDATUM keeps the original. DateTime.Parse
                    // follows the current culture, and an unparsable date goes to ErrorResult.
                    Buchungen.BELEGDATUM = split[7].Replace("\"", "");
                    if (DateTime.Parse(Buchungen.BELEGDATUM) > DateTime.Parse(faktoren.Wj_Ende))
                    {
                        Buchungen.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    }
                    else if (DateTime.Parse(Buchungen.BELEGDATUM) < DateTime.Parse(faktoren.Wj_Beginn))
                    {
                        Buchungen.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        Buchungen.BUCHUNGSDATUMTAG = Buchungen.BELEGDATUM;
                    }
                    // The fiscal-year month and the calendar month and year all come from the
                    // clamped posting date, not from the document date.
                    Buchungen.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(Buchungen.BUCHUNGSDATUMTAG)));
                    Buchungen.KaldenderJahrMonat = DateTime.Parse(Buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungen.KaldenderJahrJahr = DateTime.Parse(Buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                    // These side checks run after the date parsing, so a row that would be skipped
                    // still raises an error if its date is invalid.
                    string abrechnungs_kreis_sollseite = split[0].Replace("\"", "");
                    if (abrechnungs_kreis_sollseite == "A")
                    {
                        continue;
                    }
                    else if (abrechnungs_kreis_sollseite == "G")
                    {
                        continue;
                    }
                    else if (abrechnungs_kreis_sollseite == "I")
                    {
                        continue;
                    }
                    else if (abrechnungs_kreis_sollseite == "P")
                    {
                        continue;
                    }
                    string abrechnungs_kreis_habenseite = split[2].Replace("\"", "");
                    if (abrechnungs_kreis_habenseite == "A")
                    {
                        continue;
                    }
                    else if (abrechnungs_kreis_habenseite == "G")
                    {
                        continue;
                    }
                    else if (abrechnungs_kreis_habenseite == "I")
                    {
                        continue;
                    }
                    else if (abrechnungs_kreis_habenseite == "P")
                    {
                        continue;
                    }
                    // Column 1 is the account. Numeric values lose leading zeros through double,
                    // and SkipKonto_Check receives the Int64 form for numbers and the raw text
                    // otherwise.
                    Buchungen.AltKonto = split[1].Replace("\"", "");
                    if (double.TryParse(Buchungen.AltKonto, out var wert)) Buchungen.AltKonto = wert.ToString();
                    bool skip_sachkonto = false;
                    if (double.TryParse(Buchungen.AltKonto, out var result))
                    {
                        skip_sachkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungen.AltKonto).ToString());
                    }
                    else
                    {
                        skip_sachkonto = kontenrahmen_Alt.SkipKonto_Check(Buchungen.AltKonto);
                    }
                    if (skip_sachkonto)
                    {
                        continue;
                    }
                    // Ermitteln_Konto is given faktoren, the old chart and a fresh Unterkonto. If
                    // Abgelehnt is set afterwards, the row becomes a hint and is skipped.
                    Buchungen.KONTO = Buchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, StammUnterkonten).ToString();
                    if (Buchungen.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungen);
                        continue;
                    }
                    // Column 3 is the contra account. The literal 0000 is replaced by
                    // Alt_Skr_Sv_Sach and Splitt by Neu_Skr_VerrechnungsKonto. Free field 1 keeps
                    // this value, taken before the EB replacement further down.
                    Buchungen.AltGegenkonto = split[3].Replace("\"", "");
                    if (Buchungen.AltGegenkonto == "0000") Buchungen.AltGegenkonto = faktoren.Alt_Skr_Sv_Sach.ToString();
                    if (Buchungen.AltGegenkonto == "Splitt") Buchungen.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    Buchungen.BU_FREIESFELD1 = Buchungen.AltGegenkonto;
                    Buchungen.BU_FREIESFELD2 = split[11].Replace("\"", "");
                    Buchungen.BU_FREIESFELD3 = split[12].Replace("\"", "");
                    Buchungen.BELEGNR = split[6].Replace("\"", "");
                    Buchungen.BUCHUNGSTEXT = split[14].Replace("\"", "");
                    // Columns 8 and 9 are the debit and credit amounts, parsed in the current
                    // culture's number format. BETRAG is their difference rounded to two decimals,
                    // e.g. 100 and 0 give 100, and 0 and 25.5 give -25.5. A zero result drops the
                    // row.
                    Buchungen.BetragSoll = Convert.ToDouble(split[8].Replace("\"", ""));
                    Buchungen.BetragHaben = Convert.ToDouble(split[9].Replace("\"", ""));
                    Buchungen.BETRAG = Math.Round(Buchungen.BetragSoll - Buchungen.BetragHaben, 2);
                    if (Buchungen.BETRAG == 0) continue;
                    // The account type comes from the old account times the multiplier, applied
                    // even when the multiplier is 1. With 10001 and multiplier 10, the value
                    // 100010 is tested first against the customer range (D), then the supplier
                    // range (K), and otherwise counts as S. A value inside both ranges gets D.
                    if (Convert.ToInt64(Buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(Buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        Buchungen.TypKonto = "D";
                    }
                    else if (Convert.ToInt64(Buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren & Convert.ToInt64(Buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        Buchungen.TypKonto = "K";
                    }
                    else
                    {
                        Buchungen.TypKonto = "S";
                    }
                    // Text starting with EB sets the contra account to Alt_Skr_Sv_Sach, overriding
                    // any earlier replacement; free field 1 is not updated.
                    if (Buchungen.BUCHUNGSTEXT.StartsWith("EB"))
                    {
                        Buchungen.AltGegenkonto = faktoren.Alt_Skr_Sv_Sach.ToString();
                    }
                    // The contra account must be numeric here; otherwise the Int64 conversion
                    // throws and ErrorResult decides. On success the posting is appended.
                    Buchungen.KontenblattGegenkonto(Convert.ToInt64(Buchungen.AltGegenkonto), Buchungen.BETRAG, faktoren);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungen);
                }
                catch (Exception e)
                {
                    // OK skips only this row; any other answer stops the import and leaves the
                    // rows already added in ListeBuchung.
                    if (Buchungen.ErrorResult(e, AktuelleZeile).ToString() == "OK")
                        continue;
                    else return;
                }
            }
            DatenBuchungen.Clear();
        }


    }

}
