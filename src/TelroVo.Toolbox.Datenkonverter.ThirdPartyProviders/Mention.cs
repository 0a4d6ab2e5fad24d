/*
 * Implements the provider interface for one kind of semicolon-separated export, whose column
 * layout is described in an index.xml next to the posting journal. CanConvert recognises such an
 * export by four file names. MandantenstammAusWirtschaftsjahr builds the client record from
 * index.xml and the master-data files before any import runs. DatenEinlesen then finds the
 * individual files and lets DatenfelderErmitteln map every column name to its position on the
 * shared ThirdPartyProvidersImport; only after that does it call the readers. The readers look
 * fields up by name, accept only rows whose field count equals the size of that map, and append to
 * lists on the shared object, so their call order decides the order of entries in ListeBuchung.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The fixed property values below tell the host dialog which import options to offer and which
    /// to preselect. The only state an instance can change is Automatically,
    /// Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding, and every file read in the
    /// class uses encoding.
    /// </summary>
    class Mention : IThirdPartyProvider
    {
        #region Eigenschaften  IThirdPartyProvider

        /// <summary>
        /// Constant processing mode. The posting readers below match it: every imported row is
        /// booked against faktoren.Neu_Skr_VerrechnungsKonto, and the exported counter-account is
        /// kept only in free fields.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";
        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Controlling and tax-key administration are both reported as unsupported, so the host
        /// offers neither for this export.
        /// </summary>
        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// Asset accounting is disabled and unchecked, so the dialog neither offers nor preselects
        /// it, and none of the readers below handles such data.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;

        public bool chk_Anlagenbuchhaltung_Checked => false;

        /// <summary>
        /// Postings, customers, ledger, suppliers, general-ledger accounts and balance lists are
        /// all offered and preselected. DatenEinlesen honours the user's final choice through the
        /// matching faktoren.Chk_* flags when it collects file paths.
        /// </summary>
        public bool chk_Buchungen_Enabled => true;

        public bool chk_Buchungen_Checked => true;

        public bool chk_Debitoren_Enabled => true;

        public bool chk_Debitoren_Checked => true;

        public bool chk_Finanzbuchhaltung_Enabled => true;

        public bool chk_Finanzbuchhaltung_Checked => true;

        public bool chk_Kreditoren_Enabled => true;

        public bool chk_Kreditoren_Checked => true;

        /// <summary>
        /// Client data is preselected but locked, so the user cannot untick it and the record from
        /// MandantenstammAusWirtschaftsjahr always takes part in the import.
        /// </summary>
        public bool chk_Mandant_Enabled => false;

        public bool chk_Mandant_Checked => true;

        /// <summary>
        /// Open-item lists are neither offered nor selected, and DatenEinlesen looks for no file of
        /// that kind.
        /// </summary>
        public bool chk_OpListen_Enabled => false;

        public bool chk_OpListen_Checked => false;

        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;

        /// <summary>
        /// Balance lists are offered and preselected. Their paths feed the balance readers in every
        /// mode and, in posting mode 1, also the postings built from balances.
        /// </summary>
        public bool chk_SaldenListen_Enabled => true;

        public bool chk_SaldenListen_Checked => true;

        /// <summary>
        /// The one dialog flag that is settable, defaulting to true, so the host can switch off the
        /// processing-mode choice for this provider.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { set; get; } = true;

        /// <summary>
        /// Windows code page 1252, the Western European single-byte encoding. Every ReadAllLines
        /// and PrepareData call in the class decodes with it, so changing it changes how umlauts
        /// and other accented letters in names and descriptions are read.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        public bool Dokumente_Aufbereiten => false;

        /// <summary>
        /// Free fields are in use: the posting readers write the raw counter-account to
        /// BU_FREIESFELD1, the mapped one to BU_FREIESFELD2 and, for ledger sheets, the tax key to
        /// BU_FREIESFELD3.
        /// </summary>
        public bool FreieFelder => true;

        /// <summary>
        /// Set to true. The ledger posting and balance readers call
        /// kontenrahmen_Alt.SkipKonto_Check and drop every account it reports.
        /// </summary>
        public bool skipKonten_Standard => true;

        /// <summary>
        /// Prefix handling is switched off and locked, and both prefix values are zero, so customer
        /// and supplier numbers keep their converted form.
        /// </summary>
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => false;

        public int Praefix_Txt_Debitoren_Value => 0;

        public int Praefix_Txt_Kreditoren_Value => 0;

        #endregion

        #region CanConvert

        /// <summary>
        /// Returns ToString(), which this class does not override, so it yields the fully-qualified
        /// type name. Callers take its last dot-separated segment as the short provider name.
        /// </summary>
        public string NameDerKlasse => ToString();

        private bool indexFehlerhaft;

        /// <summary>
        /// Returns true only when the file names among the given paths include all four of: the
        /// journal, the ledger master data, the ledger balance list and index.xml. Only the
        /// lower-cased name part is compared, so folder names do not matter and "Index.XML" still
        /// counts. Extra files and duplicates are ignored, and an empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string stammdaten_sachkonten = "stammdaten_sachkonten.txt";
            string buchungsjournal = "buchungsjournal.txt";
            string saldenliste_sachkonten = "saldenliste_sachkonten.txt";
            string indexxml = "index.xml";
            bool bStammSachkonten = false;
            bool bBuchungsjournal = false;
            bool bSaldenlisteSachkonten = false;
            bool bIndexxml = false;
            foreach (string info in FremdanbieterInfos)
            {
                // FileInfo only parses the path here; the file does not have to exist for Name to
                // be read.
                FileInfo fi = new FileInfo(info);
                if (fi.Name.ToLower().Equals(buchungsjournal))
                {
                    bBuchungsjournal = true;
                }
                if (fi.Name.ToLower().Equals(stammdaten_sachkonten))
                {
                    bStammSachkonten = true;
                }
                if (fi.Name.ToLower().Equals(saldenliste_sachkonten))
                {
                    bSaldenlisteSachkonten = true;
                }
                if (fi.Name.ToLower().Equals(indexxml))
                {
                    bIndexxml = true;
                }
            }
            // All four flags must be set. For example, an export with the journal and both ledger
            // files but no index.xml is refused, because DatenfelderErmitteln later finds every
            // column through that index.
            return bBuchungsjournal && bStammSachkonten && bSaldenlisteSachkonten && bIndexxml;
        }

        #endregion

        #region EmbeddedProvider

        /// <summary>
        /// Builds a new list on each call, holding the single provider name this class serves.
        /// SetControls compares against it.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            List<string> embeddedProviders = new List<string>
            {
                "Mention"
            };
            return embeddedProviders;
        }

        #endregion

        #region SetControls

        /// <summary>
        /// True only when ProviderName equals that single name exactly, including case. Any other
        /// value, null or empty included, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool bResult = false;
            foreach (string provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    bResult = true;
                    break;
                }
            }

            return bResult;
        }
        #endregion

        #region MandantenstammAusWirtschaftsjahr

        /// <summary>
        /// Builds the client record list for the folder PathZeitraum. In manual mode the Analyse
        /// check first decides whether to go on. The method then requires exactly one posting
        /// journal (or, failing that, exactly one anl.csv) and reads client name, place and fiscal
        /// year from the index.xml in that file's folder. Next it derives account lengths from the
        /// master-data files, and finally it overlays a saved client record if dtb_mandant2.csv
        /// exists. The list holds at most one record; a failed step returns a record with Result
        /// false and an empty Mandantennummer.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListeStammMandant = new List<Mandantenstamm>();
            FileInfo fi;
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            Dictionary<String, Int32> Dict_Mandantendaten = new Dictionary<string, int>();

            // Only the exact string "manuell" runs FremdanbieterCheckManuell, which sets
            // mandantenstamm.Result. Any other value, null included, skips the check and treats it
            // as passed.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (mandantenstamm.Result)
            {
                List<string> Datein = new List<string>();
                // Searches all subfolders. A count above one means several exports lie below the
                // chosen folder, and the method refuses to combine them.
                Datein = Directory.EnumerateFiles(PathZeitraum, "buchungsjournal.txt".ToLower(), SearchOption.AllDirectories).ToList();

                if (Datein.Count > 1)
                {
                    // Error_AnzahlJahre_Result reports the count and the short class name. The
                    // method then returns a single record with Result false, so the caller sees
                    // the failure rather than an empty list.
                    mandantenstamm.Error_AnzahlJahre_Result(Datein.Count, NameDerKlasse.Split('.').Last()).ToString();
                    Datein.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    ListeStammMandant.Add(mandantenstamm);
                    return ListeStammMandant;
                }//if (Datein.Count > 1)
                else if (Datein.Count == 0) //Volldaten
                {
                    // With no journal at all, a single anl.csv is accepted instead; its folder is
                    // then searched for index.xml in the same way. If neither kind of file is
                    // found, the method falls through and returns an empty list.
                    Datein = Directory.EnumerateFiles(PathZeitraum, "anl.csv".ToLower(), SearchOption.AllDirectories).ToList();
                }
                // The loop body runs once here, since the count is one. The new Mandantenstamm
                // created inside replaces the one used for the manual check, so only that check's
                // Result carried any weight.
                if (Datein.Count == 1)
                {
                    foreach (String file in Datein)
                    {
                        mandantenstamm = new Mandantenstamm();
                        Dict_Mandantendaten.Clear();
                        // Wrapping the file path as a DirectoryInfo makes Parent the folder that
                        // holds the file. If that folder does not exist, pfad stays empty, the
                        // search below throws, and the catch turns the error into a message box.
                        DirectoryInfo di = new DirectoryInfo(file);
                        di = di.Parent;
                        string pfad = string.Empty;
                        if (di.Exists)
                        {
                            pfad = di.FullName;
                        }
                        try
                        {
                            // Only the file's own folder is searched for index.xml, not its
                            // subfolders.
                            foreach (String f in Directory.EnumerateFiles(pfad, "index.xml".ToLower(), SearchOption.TopDirectoryOnly))
                            {
                                fi = new FileInfo(f);
                                String str_Mandant = fi.Directory.Name;
                                List<String> Ausgabe = new List<string>();
                                XmlDocument doc = new XmlDocument();
                                // With no resolver set, loading does not fetch any external DTD or
                                // entity the document refers to.
                                doc.XmlResolver = null;
                                doc.Load(fi.FullName);
                                XmlNodeList dsup = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                                for (Int32 i = 0; i < dsup.Count; i++)
                                {
                                    // Removing every "/" turns the closing tags into copies of the
                                    // opening tags. For InnerXml "<Name>A &amp;
                                    // B</Name><Location>X</Location><Comment>Y</Comment>", the
                                    // split below gives "", "A &amp; B", "", "X", "", "Y", "", so
                                    // positions 1, 3 and 5 hold the three values. Any slash inside
                                    // a value is lost as well.
                                    Ausgabe.Add(dsup[i].InnerXml.Replace(@"/", ""));
                                }//for (Int32 i = 0; i < dsup.Count; i++)
                                for (Int32 i = 0; i < Ausgabe.Count; i++)
                                {
                                    string[] zeichen = { "<Name>", "<Location>", "<Comment>" };
                                    // The split relies on Name, Location and Comment appearing in
                                    // that order. A supplier element with fewer of them yields
                                    // fewer pieces, the index access throws, and the outer catch
                                    // shows the message.
                                    string[] Inhalt = Ausgabe[i].Split(zeichen, StringSplitOptions.None);
                                    // The escaped ampersand is written out as the word "und", so
                                    // "A &amp; B" becomes "A und B". With several DataSupplier
                                    // elements, the last one overwrites the values of the earlier
                                    // ones.
                                    var MandantenName = Inhalt[1].Replace("&amp;", "und");
                                    var MandantenOrt = Inhalt[3];
                                    var IPAdresse = Inhalt[5];

                                    mandantenstamm.Name1 = MandantenName;
                                    // The supplier name serves as both the first name line and the
                                    // short description of the client.
                                    mandantenstamm.Kurzbezeichnung = MandantenName;
                                    mandantenstamm.Ort = MandantenOrt;
                                    mandantenstamm.Result = true;
                                    // PathOriginalFibu records the folder that holds index.xml.
                                    // Provider is the last segment of the fully-qualified type
                                    // name.
                                    mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                    mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                }//for (Int32 i = 0; i < Ausgabe.Count; i++)
                            }//foreach (String f in Directory.EnumerateFiles(pfad, "index.xml", SearchOption.TopDirectoryOnly))  
                        }

                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis index.xml Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        // Loads the same index.xml a second time, independently of the first pass.
                        // A failure here shows the same message but keeps the name and place
                        // already set.
                        try
                        {
                            XmlDocument Doc = new XmlDocument();
                            Doc.XmlResolver = null;
                            Doc.Load(Path.Combine(di.FullName, "index.xml".ToLower()));

                            // "//Media//Table" selects every Table below any Media element. Only
                            // the table whose URL names the journal is used, because its
                            // Description carries the period.
                            foreach (XmlNode xmlNode in Doc.DocumentElement.SelectNodes("//Media//Table"))
                            {
                                // The URL is matched by substring after lower-casing, so a URL
                                // with a folder part or different case still matches. A Table
                                // without a URL child makes SelectSingleNode return null; the
                                // access then throws into the outer catch.
                                if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("buchungsjournal.txt"))
                                {
                                    XmlNode xmlNodeWj = xmlNode.SelectSingleNode("Description");
                                    {
                                        try
                                        {
                                            // Every child of Description is tried. A later child
                                            // whose text also splits into four parts overwrites
                                            // the fiscal year taken from an earlier one.
                                            foreach (XmlNode child in xmlNodeWj.ChildNodes)
                                            {
                                                string WjBeginnText = child.InnerText;
                                                if (!String.IsNullOrEmpty(WjBeginnText))
                                                {
                                                    // Expects a text of the form "Periode von MM.YYYY
                                                    // bis MM.YYYY". Removing the prefix and replacing "
                                                    // bis " with "." leaves "MM.YYYY.MM.YYYY", which
                                                    // splits into begin month, begin year, end month and
                                                    // end year. Any other shape gives a different part
                                                    // count and leaves the fiscal-year fields as they
                                                    // were.
                                                    var splitted = WjBeginnText.Replace("Periode von ", string.Empty).Replace(" bis ", ".").Split('.');
                                                    if (splitted.Length == 4)
                                                    {
                                                        // The begin day is always "01", so WjBeginn reads
                                                        // "01.MM.YYYY", and Jahr takes the begin year.
                                                        mandantenstamm.WjBeginnTag = "01";
                                                        mandantenstamm.WjBeginnMonat = splitted[0];
                                                        mandantenstamm.WjBeginnJahr = splitted[1];
                                                        mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                                        mandantenstamm.WjBeginn = mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                                        mandantenstamm.WjEndeMonat = splitted[2];
                                                        mandantenstamm.WjEndeJahr = splitted[3];
                                                        // The end day is the last day of the end month: end
                                                        // month 02 in a leap year gives "29", and end month
                                                        // 06 gives "30". Non-numeric parts make
                                                        // Convert.ToInt32 throw; the empty inner catch drops
                                                        // that error, leaving the end fields partly set.
                                                        mandantenstamm.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandantenstamm.WjEndeJahr), Convert.ToInt32(mandantenstamm.WjEndeMonat)).ToString();
                                                        mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis index.xml Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        // Detects account lengths. Any exception in this block is dropped without
                        // a message, and the record keeps whatever was set before the error.
                        try
                        {
                            List<string> Dateien = new List<string>();
                            List<string> wert = new List<string>();
                            //Sachkontenlängen ermitteln
                            Dateien = Directory.EnumerateFiles(PathZeitraum, "stammdaten_sachkonten.txt".ToLower(), SearchOption.AllDirectories).ToList();
                            if (Dateien.Count > 0)
                            {
                                // In the ledger master rows, field 1 holds the description and
                                // field 0 the account number. Quotes are stripped from both before
                                // they are compared or converted.
                                Int32 zaehler = 1;
                                Int32 zaehlerInner = 0;
                                string wertNum = string.Empty;
                                string wertDeb = string.Empty;
                                string wertTrans = string.Empty;
                                string wertKasse = string.Empty;
                                string wertEdv = string.Empty;
                                string wertSvSach = string.Empty;
                                string wertSvKred = string.Empty;
                                wert = File.ReadAllLines(Dateien.First(), encoding).ToList();
                                // Each of the seven scans finds the first row whose lower-cased
                                // description starts with a given text, and keeps that row's
                                // account number. The number goes through Int64 to drop leading
                                // zeros, so "\"01200\"" becomes "1200". If no row matches, the
                                // value stays empty. A row with fewer than two fields, or a number
                                // that is not an integer, throws and ends the whole detection.
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        wertNum = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertNum = Convert.ToString(Convert.ToInt64(wertNum));
                                        break;
                                    }
                                }
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    // Because this is a prefix test, a longer description that
                                    // begins with the searched text also matches; the first such
                                    // row in file order wins.
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lieferungen u.leistung"))
                                    {
                                        wertDeb = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertDeb = Convert.ToString(Convert.ToInt64(wertDeb));
                                        break;
                                    }
                                }
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        wertTrans = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertTrans = Convert.ToString(Convert.ToInt64(wertTrans));
                                        break;
                                    }
                                }
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        wertKasse = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertKasse = Convert.ToString(Convert.ToInt64(wertKasse));
                                        break;
                                    }
                                }
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        wertEdv = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertEdv = Convert.ToString(Convert.ToInt64(wertEdv));
                                        break;
                                    }
                                }
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortraege sachkonten"))
                                    {
                                        wertSvSach = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertSvSach = Convert.ToString(Convert.ToInt64(wertSvSach));
                                        break;
                                    }
                                }
                                for (int i = 0; i < wert.Count; i++)
                                {
                                    if (wert[i].Split(';').ElementAt(zaehler).Replace("\"", string.Empty).ToLower().StartsWith("verbindl. aus lieferungen u. leistungen"))
                                    {
                                        wertSvKred = wert[i].Split(';').ElementAt(zaehlerInner).Replace("\"", string.Empty);
                                        wertSvKred = Convert.ToString(Convert.ToInt64(wertSvKred));
                                        break;
                                    }
                                }
                                // SkrParameter receives all seven numbers, empty ones included,
                                // and sets the general-ledger parameters on the record.
                                // "ermittelt" marks the ledger length as derived from the data
                                // rather than entered.
                                mandantenstamm.SkrParameter(mandantenstamm, wertNum, wertDeb, wertTrans, wertKasse, wertEdv, wertSvSach, wertSvKred);
                                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            }//if (Dateien.Count > 0)

                            //Personenkontenlängen ermitteln
                            String deb = "stammdaten_debitoren.txt";
                            String kred = "stammdaten_kreditoren.txt";
                            List<string> DateienD = new List<string>();
                            List<string> DateienK = new List<string>();
                            List<string> WertD = new List<string>();
                            List<string> WertK = new List<string>();
                            List<Int32> Kto_Laenge = new List<Int32>();
                            List<Int32> Kto_LaengeD = new List<Int32>();
                            List<Int32> Kto_LaengeK = new List<Int32>();
                            DateienD = Directory.EnumerateFiles(PathZeitraum, deb.ToLower(), SearchOption.AllDirectories).ToList();
                            if (DateienD.Count > 0)
                            {
                                WertD = File.ReadAllLines(DateienD.First(), encoding).ToList();
                                for (int i = 0; i < WertD.Count; i++)
                                {
                                    // Takes the personal account number from field 0, with
                                    // straight quotes and German-style low and high quotes
                                    // removed. Parsing it as a double and printing it again drops
                                    // leading zeros, so "010001" counts as 5 digits. A non-numeric
                                    // first field, such as a header text, is measured as it
                                    // stands.
                                    string b = WertD[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    Double double_b;
                                    if (Double.TryParse(b, out double_b))
                                    {
                                        b = double_b.ToString();
                                    }
                                    Kto_LaengeD.Add(b.Length);
                                    // Each length goes into its own list (customers or suppliers)
                                    // and into the combined list; Personen_Laengen receives all
                                    // three lists.
                                    Kto_Laenge.Add(b.Length);
                                }
                            }
                            DateienD.Clear();
                            WertD.Clear();
                            // The supplier master file is scanned the same way; customers and
                            // suppliers both feed the combined list Kto_Laenge.
                            DateienK = Directory.EnumerateFiles(PathZeitraum, kred.ToLower(), SearchOption.AllDirectories).ToList();
                            if (DateienK.Count > 0)
                            {
                                WertK = File.ReadAllLines(DateienK.First(), encoding).ToList();
                                for (int i = 0; i < WertK.Count; i++)
                                {
                                    string b = WertK[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    Double double_b;
                                    if (Double.TryParse(b, out double_b))
                                    {
                                        b = double_b.ToString();
                                    }
                                    Kto_LaengeK.Add(b.Length);
                                    Kto_Laenge.Add(b.Length);
                                }
                            }
                            // Personen_Laengen may clear Result. In that case the method returns
                            // the failed record at once with an empty Mandantennummer, and the
                            // saved-record overlay below is skipped.
                            mandantenstamm.Personen_Laengen(mandantenstamm, Kto_LaengeD, Kto_LaengeK, Kto_Laenge);
                            if (!mandantenstamm.Result)
                            {
                                mandantenstamm.Mandantennummer = string.Empty;
                                ListeStammMandant.Add(mandantenstamm);
                                return ListeStammMandant;
                            }
                            // Only a non-empty derived length is marked "ermittelt"; otherwise the
                            // personal-account length type is left unchanged.
                            if (!String.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                            {
                                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                            }

                            Dateien.Clear();
                            wert.Clear();
                        }
                        catch (Exception ex)
                        {

                        }

                        List<string> mandstamm = new List<String>();
                        // A saved client record file anywhere below PathZeitraum, matched by
                        // exactly this name, is applied last. Its values therefore override
                        // everything derived above.
                        mandstamm = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                        if (mandstamm.Count > 0)
                        {
                            mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandstamm);
                        }

                        ListeStammMandant.Add(mandantenstamm);

                    }//foreach (String file in Datein)
                }//if (Datein.Count == 1)
            }//if (mandantenstamm.Result)
            else if (analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                mandantenstamm.Mandantennummer = string.Empty;
                ListeStammMandant.Add(mandantenstamm);
                return ListeStammMandant;
            }
            // Returns the single-record list after a successful pass, or an empty list when
            // neither a journal nor an anl.csv was found.
            return ListeStammMandant;
        }

        #endregion

        #region DatenEinlesen

        /// <summary>
        /// Collects the paths of up to nine known text files below faktoren.Path_Import, each only
        /// if its import option is ticked. It then builds the column maps and runs the readers in a
        /// fixed order: master data first; then either account-sheet postings
        /// (Aufbereitung_Buchungssatz 0) or postings derived from balance lists (1); the balance
        /// lists last. Any other mode value imports only master data and balances. An empty path
        /// means the file was absent or unticked, and its reader is skipped.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            #region Definitionen
            String path_Stamm_Sachkonten = string.Empty, path_Stamm_Debitoren = string.Empty, path_Stamm_Kreditoren = string.Empty, path_Saldenliste_Sachkonten = string.Empty, path_Saldenliste_Debitoren = string.Empty, path_Saldenliste_Kreditoren = string.Empty;
            String path_KontoblattDeb = string.Empty, path_KontoblattKred = string.Empty, path_KontoblattSach = string.Empty;
            FileInfo fi;
            #endregion

            // The search is recursive and compares only the lower-cased file name. If the same
            // name exists in several folders, the last one enumerated wins.
            foreach (String file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);
                String dateiname = fi.Name.ToLower();
                if (dateiname.Equals("stammdaten_sachkonten.txt"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Stamm_Sachkonten = fi.FullName;
                    }
                }
                if (dateiname.Equals("stammdaten_debitoren.txt"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Stamm_Debitoren = fi.FullName;
                    }
                }
                if (dateiname.Equals("stammdaten_kreditoren.txt"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_Stamm_Kreditoren = fi.FullName;
                    }
                }
                if (dateiname.Equals("kontenblaetter_debitoren.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_KontoblattDeb = fi.FullName;
                    }
                }
                if (dateiname.Equals("kontenblaetter_kreditoren.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_KontoblattKred = fi.FullName;
                    }
                }
                if (dateiname.Equals("kontenblaetter_sachkonten.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_KontoblattSach = fi.FullName;
                    }
                }
                if (dateiname.Equals("saldenliste_debitoren.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste_Debitoren = fi.FullName;
                    }
                }
                if (dateiname.Equals("saldenliste_kreditoren.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste_Kreditoren = fi.FullName;
                    }
                }
                if (dateiname.Equals("saldenliste_sachkonten.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste_Sachkonten = fi.FullName;
                    }
                }
            }//foreach (String file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))

            // Must run before every reader. The readers find columns only through the dictionaries
            // it fills. If index.xml is missing or broken, the import stops here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (indexFehlerhaft)
            {
                return;
            }

            #region Stammdaten

            if (!string.IsNullOrEmpty(path_Stamm_Sachkonten))
            {
                Stamm_Sachkonten(path_Stamm_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Stamm_Debitoren))
            {
                Stamm_Debitoren(path_Stamm_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Stamm_Kreditoren))
            {
                Stamm_Kreditoren(path_Stamm_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Kontenblätter
            // Mode 0 imports the customer, supplier and ledger account sheets row by row as
            // individual postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_KontoblattDeb))
                {
                    BuchungenDebitoren(path_KontoblattDeb, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_KontoblattKred))
                {
                    BuchungenKreditoren(path_KontoblattKred, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_KontoblattSach))
                {
                    BuchungenSachkonten(path_KontoblattSach, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            #endregion

            #region Saldenlisten als Buchungssätze

            // Mode 1 turns each balance-list row into an opening posting and movement postings,
            // instead of reading account sheets.
            if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(path_Saldenliste_Sachkonten))
                {
                    Buchungen_Saldenliste_Sachkonten(path_Saldenliste_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_Saldenliste_Debitoren))
                {
                    Buchungen_Saldenliste_Debitoren(path_Saldenliste_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_Saldenliste_Kreditoren))
                {
                    Buchungen_Saldenliste_Kreditoren(path_Saldenliste_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            #endregion

            #region Saldenlisten

            // Balance lists are read in every mode. In mode 0 these readers also add one opening
            // posting per account with a non-zero opening balance; they skip that step in mode 1,
            // where the posting builders above have already created it.
            if (!string.IsNullOrEmpty(path_Saldenliste_Sachkonten))
            {
                Saldenliste_Sachkonten(path_Saldenliste_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Saldenliste_Debitoren))
            {
                Saldenliste_Debitoren(path_Saldenliste_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Saldenliste_Kreditoren))
            {
                Saldenliste_Kreditoren(path_Saldenliste_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion

        }

        /// <summary>
        /// Rebuilds all nine column maps from index.xml. Each Table whose URL contains a known file
        /// name contributes its VariableLength children in document order, as child Name mapped to
        /// position. For example, children Konto, Bezeichnung and SV-Soll give Konto→0,
        /// Bezeichnung→1 and SV-Soll→2, and every row of that file must then have exactly three
        /// fields.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // New dictionaries are created on each run, so no earlier layout carries over. A file
            // whose table is missing from index.xml keeps an empty map.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int> { };

            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren = new Dictionary<string, int> { };
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int> { };

            indexFehlerhaft = false;
            String indexxml = "index.xml";

            List<string> Dateien0 = new List<string>();
            // index.xml is expected in the folder of the first journal found. Without a journal,
            // nothing is read and all maps stay empty, with no message shown.
            Dateien0 = Directory.EnumerateFiles(faktoren.Path_Import, "buchungsjournal.txt".ToLower(), SearchOption.AllDirectories).ToList();
            if (Dateien0.Count > 0)
            {
                DirectoryInfo di = new DirectoryInfo(Dateien0.First());
                di = di.Parent;
                if (File.Exists(Path.Combine(di.FullName, indexxml)))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;

                    try
                    {
                        doc.Load(Path.Combine(di.FullName, indexxml));

                        // The nine URL checks below run on every Table independently; each fills
                        // only its own dictionary.
                        foreach (XmlNode xmlNode in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("stammdaten_sachkonten.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    // If VariableLength is missing, xmlNodeVarLange is null and
                                    // this loop throws. The catch's continue then moves straight
                                    // to the next Table, skipping the remaining URL checks for
                                    // this one.
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element throws here. Its
                                            // continue skips i++, so that child takes no position
                                            // and the columns after it shift down by one.
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        // A repeated name keeps its first position, but i still
                                        // advances. The map then has fewer entries than the file
                                        // has fields, so the field-count test in the reader
                                        // rejects every row of that file.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("stammdaten_sachkonten.txt"))
                            // Customer master columns go into Dict_Debitoren, which
                            // Stamm_Debitoren uses. Missing names and duplicates are handled as
                            // for the ledger table.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("stammdaten_debitoren.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("stammdaten_debitoren.txt"))
                            // Supplier master columns go into Dict_Kreditoren, which
                            // Stamm_Kreditoren uses.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("stammdaten_kreditoren.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("stammdaten_kreditoren.txt"))

                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("buchungsjournal.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("buchungsjournal.txt"))

                            // Customer account-sheet columns go into Dict_Buchungen_Debitoren,
                            // which BuchungenDebitoren uses in mode 0.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenblaetter_debitoren.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Debitoren.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenblaetter_debitoren.txt"))
                            // Supplier account-sheet columns go into Dict_Buchungen_Kreditoren,
                            // which BuchungenKreditoren uses in mode 0.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenblaetter_kreditoren.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenblaetter_kreditoren.txt"))
                            // Ledger account-sheet columns go into Dict_Buchungen_Sachkonten,
                            // which BuchungenSachkonten uses in mode 0.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenblaetter_sachkonten.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenblaetter_sachkonten.txt"))
                            // Customer balance-list columns go into Dict_Saldenliste_Debitoren.
                            // Both Saldenliste_Debitoren and, in mode 1,
                            // Buchungen_Saldenliste_Debitoren read with this map.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste_debitoren.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste_debitoren.txt"))
                            // Supplier balance-list columns go into Dict_Saldenliste_Kreditoren,
                            // which the supplier balance reader and the mode-1 posting builder
                            // share.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste_kreditoren.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste_kreditoren.txt"))
                            // Ledger balance-list columns go into Dict_Saldenliste_Sachkonten,
                            // which the ledger balance reader and the mode-1 posting builder
                            // share.
                            if (xmlNode.SelectSingleNode("URL").InnerText != null && xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste_sachkonten.txt"))
                            {
                                XmlNode xmlNodeVarLange = xmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    Int32 i = 0;
                                    foreach (XmlNode child in xmlNodeVarLange.ChildNodes)
                                    {
                                        Datenfeld d = new Datenfeld();
                                        try
                                        {
                                            d.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.ContainsKey(d.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(d.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }

                            }//if (xmlNode.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste_sachkonten.txt"))
                        }//foreach (XmlNode xmlNode in doc.DocumentElement.SelectNodes("//Media//Table"))
                    }//try
                    catch (Exception ex)
                    {
                        // A load or parse error lands here after the message, and DatenEinlesen
                        // then stops before the readers.
                        MessageBox.Show($"{ex.Message}" + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + "\r\n\r\n" + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        indexFehlerhaft = true;
                    }
                }//if (File.Exists(Path.Combine(di.FullName, indexxml))
                else
                {
                    // Without index.xml beside the journal DatenEinlesen stops before the
                    // readers.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    indexFehlerhaft = true;
                }
                Dateien0.Clear();

            }//if (Dateien0.Count > 0)
        }

        #region Sachkonten

        /// <summary>
        /// Turns each ledger master row into a Sachkonto. The number is mapped through
        /// kontenrahmen_Alt. A mapped number with a dot is split into a main account and an
        /// Unterkonto. Numbers that are not numeric after mapping are either listed for the user or
        /// dropped, depending on whether a chart change is active. At the end the account list is
        /// deduplicated and both lists are sorted numerically.
        /// </summary>
        private void Stamm_Sachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each line at ";" into an array of fields. Quotes remain in the
            // fields and are stripped field by field below.
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // Counts the rows seen; ErrorResult receives it so its message can name the failing
            // row.
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                #endregion

                // Rows with any other field count are skipped silently here, unlike the posting
                // readers, which show a message for each.
                if (test.Count() == thirdPartyProvidersImport.Dict_Sachkonten.Count)
                {
                    try
                    {
                        // Master records are dated at the start of the fiscal year and carry the
                        // new client number.
                        sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        Int32 i = 0;    //Hilfsvariable für die Ermittlung des Datensatzes.

                        #region Konto

                        // Without a "Konto-Nr." column in the map, every row is skipped.
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Konto-Nr.", out i))
                        {
                            sachkonto.AltKonto = test[i].Replace("\"", "");
                            double konto;
                            // Going through double drops leading zeros, so "0480" becomes "480"
                            // before the chart lookup.
                            if (double.TryParse(sachkonto.AltKonto, out konto))
                            {
                                sachkonto.AltKonto = konto.ToString();
                            }
                            // Konverter_Konto_Sachkonten maps the old number to the target chart,
                            // taking into account whether a chart change is active.
                            sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            // A non-numeric result without a chart change flags the account as
                            // Abgelehnt and adds it to the class-level
                            // Liste_Hinweis_Konten_Sachkonten for the user. With a chart change
                            // active, the row is dropped without notice.
                            if (double.TryParse(sachkonto.KONTO, out konto))
                            {
                            }
                            else
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Bezeichnung
                        // The description fills both the short text and the full text. If the
                        // column is absent, both stay unset.
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out i))
                        {
                            sachkonto.KURZBEZ = test[i].Replace("\"", "");
                            sachkonto.BEZEICHNUNG = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Unterkontenermittlung
                        // A mapped number such as "4400.1" yields main account "4400" and sub
                        // number "1". UnterkontoSachkontoErmitteln receives the client number as
                        // Int64, the fiscal-year start, the sub number, the description and the
                        // main number. The main account's texts are then cleared, so the
                        // description stays only with the sub-account. A non-numeric client number
                        // throws into the catch.
                        string[] ausgabe = sachkonto.KONTO.Split('.');
                        if (ausgabe.Length > 1)
                        {
                            sachkonto.KONTO = ausgabe[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, ausgabe[1], sachkonto.BEZEICHNUNG, ausgabe[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }
                        #endregion

                        double worker;
                        // Sachkonto_Nummern_Erweitern adjusts the number to the target length
                        // defined by faktoren; a non-numeric KONTO skips that step.
                        if (double.TryParse(sachkonto.KONTO, out worker))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        // Only the dotted branch calls UnterkontoSachkontoErmitteln, and the
                        // sub-account is stored only when its SATZARTUKTO reads "UK".
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult shows the exception together with the row counter. On "OK"
                        // the next row follows; any other answer leaves the method at once,
                        // skipping the deduplication and sorting below, while rows already added
                        // remain.
                        if (sachkonto.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
            // Distinct relies on Sachkonto's own equality. The sort uses the numeric value of
            // KONTO, so 900 comes before 1200, whereas as text it would come after.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account first, then by sub-account number, both
            // numerically.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        #endregion

        #region Debitoren

        /// <summary>
        /// Maps each customer master row to a Personenkonto. The number comes from "Debitor" via
        /// kontenrahmen_Alt, is optionally multiplied and is checked against the new customer
        /// range; names, street, country, place and VAT ID follow. Rows outside the range, or with
        /// non-numeric numbers, go to the class-level hint list. Cancelling the range dialog aborts
        /// the file, and the final sort does not run.
        /// </summary>
        private void Stamm_Debitoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Personenkonto personenkonto = new Personenkonto();
                #endregion

                // Only rows whose field count equals the size of the customer column map are
                // imported; all others are skipped silently.
                if (test.Count() == thirdPartyProvidersImport.Dict_Debitoren.Count)
                {
                    try
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        Int32 i = 0;    //Hilfsvariable für die Ermittlung des Datensatzes.

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Debitor", out i)) //Konto erm.
                        {
                            personenkonto.AltKonto = test[i].Replace("\"", "");
                            double konto;
                            if (double.TryParse(personenkonto.AltKonto, out konto))
                            {
                                personenkonto.AltKonto = konto.ToString();
                            }
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (double.TryParse(personenkonto.KONTO, out konto))
                            {
                                // A multiplier above 1 lengthens every customer number; for
                                // example, 10001 × 10 gives 100010. A multiplier of 1 or less
                                // leaves the number unchanged.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // Range check against Neu_Skr_Von_Debitoren to
                                // Neu_Skr_Bis_Debitoren. With a range of 10000 to 69999, a
                                // multiplied number 700010 lies outside. Error_Multiplizieren asks
                                // the user: OK lists the account and skips the row, and any other
                                // answer ends the method.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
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
                                // A non-numeric mapped number is handled as in the ledger reader:
                                // it is listed as Abgelehnt without a chart change, and dropped
                                // silently with one.
                                if (!faktoren.KrWechselAktiv)
                                {
                                    personenkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Kurzbezeichnung
                        // "Name 2" becomes both the description and the short text. A row whose
                        // "Name 2" is empty is dropped entirely, while a file with no such column
                        // keeps all rows.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name 2", out i))
                        {
                            personenkonto.BEZEICHNUNG = test[i].Replace("\"", "");
                            personenkonto.KURZBEZ = test[i].Replace("\"", "");
                            if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                            {
                                continue;
                            }
                        }
                        #endregion

                        // "Name 1" and "Name 3" fill the second and third description lines.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name 1", out i))
                        {
                            personenkonto.BEZEICHNUNG2 = test[i].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name 3", out i))
                        {
                            personenkonto.BEZEICHNUNG3 = test[i].Replace("\"", "");
                        }

                        #region Straße
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out i))
                        {
                            personenkonto.STRASSE = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Länderkennzeichen
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LKZ", out i))
                        {
                            // Every "DE" in the country field is replaced by "D", so "DE" gives
                            // LAND "D". LandIsoCode keeps the unreplaced value only when it has
                            // exactly two characters: "DE" stays "DE", and a three-letter code
                            // leaves LandIsoCode unset.
                            personenkonto.LAND = test[i].Replace("\"", "").Replace("DE", "D");
                            if (test[i].Replace("\"", "").Length == 2)
                            {
                                personenkonto.LandIsoCode = test[i].Replace("\"", "");
                            }
                        }
                        #endregion

                        #region Ort
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out i))
                        {
                            personenkonto.ORT = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Umsatzsteuer-ID
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Umsatzsteuer-ID", out i))
                        {
                            personenkonto.USTID = test[i].Replace("\"", "");
                        }
                        #endregion

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    catch (Exception ex)
                    {
                        if (personenkonto.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
            // Customers are sorted by the numeric value of their account number.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion

        #region Kreditoren

        /// <summary>
        /// Same mapping as for customers, except that the number comes from "Kreditor", the range
        /// check uses the new supplier range, and the records go to ListeStammKreditoren.
        /// </summary>
        private void Stamm_Kreditoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Personenkonto personenkonto = new Personenkonto();
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Kreditoren.Count)
                {
                    try
                    {
                        #region BUCHUNGSDATUMTAG, MANDANT
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion

                        Int32 i = 0;    //Hilfsvariable für die Ermittlung des Datensatzes.

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Kreditor", out i)) //Konto erm.
                        {
                            personenkonto.AltKonto = test[i].Replace("\"", "");
                            double konto;
                            if (double.TryParse(personenkonto.AltKonto, out konto))
                            {
                                personenkonto.AltKonto = konto.ToString();
                            }
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (double.TryParse(personenkonto.KONTO, out konto))
                            {
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    // Uses the same personal-account multiplier as customers, so
                                    // customer and supplier numbers are lengthened alike.
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }
                                // The range is Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren.
                                // OK in the dialog lists and skips the row; any other answer ends
                                // the method without sorting.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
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
                                if (!faktoren.KrWechselAktiv)
                                {
                                    personenkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }

                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Kurzbezeichnung
                        // As with customers, an empty "Name 2" drops the supplier row.
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name 2", out i))
                        {
                            personenkonto.BEZEICHNUNG = test[i].Replace("\"", "");
                            personenkonto.KURZBEZ = test[i].Replace("\"", "");
                            if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                            {
                                continue;
                            }
                        }
                        #endregion

                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name 1", out i))
                        {
                            personenkonto.BEZEICHNUNG2 = test[i].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name 3", out i))
                        {
                            personenkonto.BEZEICHNUNG3 = test[i].Replace("\"", "");
                        }

                        #region Straße
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out i))
                        {
                            personenkonto.STRASSE = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Länderkennzeichen
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LKZ", out i))
                        {
                            // The country field gets the same "DE" to "D" replacement, and the
                            // same two-character rule for LandIsoCode.
                            personenkonto.LAND = test[i].Replace("\"", "").Replace("DE", "D");
                            if (test[i].Replace("\"", "").Length == 2)
                            {
                                personenkonto.LandIsoCode = test[i].Replace("\"", "");
                            }
                        }
                        #endregion

                        #region Ort
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out i))
                        {
                            personenkonto.ORT = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Umsatzsteuer-ID
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Umsatzsteuer-ID", out i))
                        {
                            personenkonto.USTID = test[i].Replace("\"", "");
                        }
                        #endregion

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                    catch (Exception ex)
                    {
                        if (personenkonto.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
            // Suppliers are sorted by the numeric value of their account number.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion

        #region BuchungenDebitoren

        /// <summary>
        /// Reads the customer account-sheet rows into postings. Each row keeps its own account,
        /// date, amount, voucher number and text, and is booked with key "4" against the clearing
        /// account. The raw counter-account goes to BU_FREIESFELD1 and the mapped one to
        /// BU_FREIESFELD2. Zero amounts, and "alter saldo" rows without a specific counter-account,
        /// are dropped.
        /// </summary>
        private void BuchungenDebitoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts use the German format, so "1.234,56" reads as 1234.56 whatever the machine's
            // culture is.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 zaehler = 0, i = 0;
            foreach (String[] test in Datei)
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                zaehler++;
                // A row whose field count differs shows one dialog per bad row and is skipped. The
                // dialog names the 1-based row number, counted over all rows of the file.
                if (test.Count() != thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Count)
                {
                    MessageBox.Show("Der Datensatz in Zeile " + zaehler + " ist fehlerhaft und wird überprungen.", "BuchungenDebitoren");
                }
                else
                {
                    try
                    {
                        #region Mandant
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Konto", out i))
                        {
                            buchung.AltKonto = test[i].Replace("\"", "");
                            // A row with an empty account field produces no posting.
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                continue;
                            }
                            double hilfeKonto;
                            if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                            {
                                buchung.AltKonto = hilfeKonto.ToString();
                            }
                            // Ermitteln_Konto_Eindeutig_Personenkonten resolves the AltKonto of
                            // this buchung with faktoren and the old chart, may fill unterkonto,
                            // and sets Abgelehnt. A flagged posting goes to the class-level hint
                            // list instead of ListeBuchung.
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }

                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Datum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Belegdatum", out i))
                        {
                            buchung.BELEGDATUM = test[i].Replace("\"", "");
                            // BelegdatumsPruefung receives the voucher date. The voucher date also
                            // becomes the booking date. WjMonat comes from
                            // ErmittelnWirtschaftJahresMonat given Wj_Beginn and that date, and
                            // calendar month and year are stored separately.
                            buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime datum))
                            {
                                continue;
                            }
                            buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        #endregion

                        #region Gegenkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Gegenkonto", out i))
                        {
                            // "DIVERSE" is replaced by "0" in the raw counter-account. For
                            // customers only, "0" is then replaced by the clearing account before
                            // Ermitteln_Gegenkonto maps it. BU_FREIESFELD2 therefore holds the
                            // mapped clearing account, while BU_FREIESFELD1 keeps "0".
                            buchung.BU_FREIESFELD1 = test[i].Replace("\"", "").Replace("DIVERSE", "0");
                            buchung.AltGegenkonto = buchung.BU_FREIESFELD1;
                            if (buchung.AltGegenkonto.Equals("0"))
                            {
                                buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            }
                            buchung.BU_FREIESFELD2 = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        }
                        // A missing counter-account column, or a value that is not an integer,
                        // falls back to the clearing account: "1200" stays as it is, while "12A"
                        // becomes the clearing account number.
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        Int64 umwand = 0;
                        if (Int64.TryParse(buchung.AltGegenkonto, out umwand))
                        {
                            buchung.AltGegenkonto = buchung.AltGegenkonto;
                        }
                        else
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        #endregion

                        #region Betrag
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Soll EUR", out i))
                        {
                            buchung.BetragSoll = Convert.ToDouble(test[i].Replace("\"", ""), ci);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Haben EUR", out i))
                        {
                            buchung.BetragHaben = Convert.ToDouble(test[i].Replace("\"", ""), ci);
                        }
                        // Debit minus credit, rounded to cents. For example, Soll 0 and Haben
                        // 119,00 give −119.00; the sign carries the side.
                        buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        #endregion

                        #region Ignoriere Null Buchungen
                        // Rows whose debit and credit cancel out to 0.00 produce no posting.
                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }

                        #endregion

                        #region Belegnummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Beleg-Nr.", out i))
                        {
                            buchung.BELEGNR = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Buchungstext
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Buchungstext", out i))
                        {
                            // Semicolons in the text become "-", which keeps the field separator
                            // of these files out of the text.
                            buchung.BUCHUNGSTEXT = test[i].Replace("\"", "").Replace(";", "-");
                        }
                        #endregion

                        #region Alter Saldo Prüfung
                        // Rows whose counter-account was "DIVERSE" or "0" and whose text is "Alter
                        // Saldo" in any case are dropped. In mode 0, opening balances reach
                        // ListeBuchung as "SV" postings from the balance-list readers instead.
                        if (buchung.BU_FREIESFELD1.Equals("0") & buchung.BUCHUNGSTEXT.ToLower().Equals("alter saldo"))
                        {
                            continue;
                        }
                        #endregion

                        // Every kept row is booked with key "4" against the clearing account. The
                        // original counter-account survives only in the free fields.
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    }
                    catch (Exception ex)
                    {
                        // On "OK" from ErrorResult the next row follows; any other answer stops
                        // reading the file, and the postings added so far stay in ListeBuchung.
                        if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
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
            Datei.Clear();
        }

        #endregion

        #region BuchungenKreditoren

        /// <summary>
        /// Same flow as for customer account sheets, reading the supplier sheet with its own column
        /// map. The one difference is how a "0" counter-account is handled.
        /// </summary>
        private void BuchungenKreditoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 zaehler = 0, i = 0;
            foreach (String[] test in Datei)
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                zaehler++;
                if (test.Count() != thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Count)
                {
                    MessageBox.Show("Der Datensatz in Zeile " + zaehler + " ist fehlerhaft und wird überprungen.", "BuchungenKreditoren");
                }
                else
                {
                    try
                    {
                        #region Mandant
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Konto", out i))
                        {
                            buchung.AltKonto = test[i].Replace("\"", "");
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                continue;
                            }
                            double hilfeKonto;
                            if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                            {
                                buchung.AltKonto = hilfeKonto.ToString();
                            }
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }


                        #endregion

                        #region Datum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Belegdatum", out i))
                        {
                            buchung.BELEGDATUM = test[i].Replace("\"", "");
                            buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime datum))
                            {
                                continue;
                            }
                            buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        #endregion

                        #region Gegenkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Gegenkonto", out i))
                        {
                            // Unlike customer rows, a "0" counter-account is passed to
                            // Ermitteln_Gegenkonto as it stands. "0" also parses as an integer, so
                            // AltGegenkonto stays "0" rather than falling back to the clearing
                            // account.
                            buchung.BU_FREIESFELD1 = test[i].Replace("\"", "").Replace("DIVERSE", "0");
                            buchung.AltGegenkonto = buchung.BU_FREIESFELD1;
                            buchung.BU_FREIESFELD2 = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        }
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        Int64 umwand = 0;
                        if (Int64.TryParse(buchung.AltGegenkonto, out umwand))
                        {
                            buchung.AltGegenkonto = buchung.AltGegenkonto;
                        }
                        else
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        #endregion

                        #region Betrag
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Soll EUR", out i))
                        {
                            buchung.BetragSoll = Convert.ToDouble(test[i].Replace("\"", ""), ci);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Haben EUR", out i))
                        {
                            buchung.BetragHaben = Convert.ToDouble(test[i].Replace("\"", ""), ci);
                        }
                        // Soll minus Haben in German number format, rounded to cents, exactly as
                        // on customer sheets.
                        buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        #endregion

                        #region Ignoriere Null Buchungen
                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }

                        #endregion

                        #region Belegnummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Beleg-Nr.", out i))
                        {
                            buchung.BELEGNR = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Buchungstext
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Buchungstext", out i))
                        {
                            buchung.BUCHUNGSTEXT = test[i].Replace("\"", "").Replace(";", "-");
                        }
                        #endregion

                        #region Alter Saldo Prüfung
                        if (buchung.BU_FREIESFELD1.Equals("0") & buchung.BUCHUNGSTEXT.ToLower().Equals("alter saldo"))
                        {
                            continue;
                        }
                        #endregion

                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    }
                    catch (Exception ex)
                    {
                        if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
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
            Datei.Clear();
        }

        #endregion

        #region BuchungenSachkonten

        /// <summary>
        /// Reads the ledger account-sheet rows into postings. Compared with the personal-account
        /// sheets, it also drops accounts on the skip list, resolves numbers with
        /// Ermitteln_Konto_Eindeutig_Sachkonten (which can return a sub-account), and stores the
        /// tax key in BU_FREIESFELD3.
        /// </summary>
        private void BuchungenSachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 zaehler = 0, i = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                zaehler++;
                #endregion

                if (test.Count() != thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Count)
                {
                    MessageBox.Show("Der Datensatz in Zeile " + zaehler + " ist fehlerhaft und wird überprungen.", "BuchungenSachkonten");
                }
                else
                {
                    try
                    {
                        #region Mandant
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion

                        #region Konto und ggf. Unterkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Konto", out i))
                        {
                            buchung.AltKonto = test[i].Replace("\"", "");
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                continue;
                            }
                            double hilfeKonto;
                            if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                            {
                                buchung.AltKonto = hilfeKonto.ToString();
                            }
                            bool skip = false;
                            if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                            {
                                // The skip list is queried with the Int64 form of a numeric
                                // number, for example "480"; a non-numeric number is passed as
                                // text. A listed account contributes no postings at all.
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }
                            if (skip)
                            {
                                continue;
                            }

                            //Unterkontoermittlung
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Datum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out i))
                        {
                            buchung.BELEGDATUM = test[i].Replace("\"", "");
                            buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime datum))
                            {
                                continue;
                            }
                            buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        #endregion

                        #region Gegenkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkonto", out i))
                        {
                            buchung.BU_FREIESFELD1 = test[i].Replace("\"", "").Replace("DIVERSE", "0");
                            buchung.AltGegenkonto = buchung.BU_FREIESFELD1;
                            // The counter-account is mapped as on supplier sheets; a "0" is not
                            // replaced before mapping.
                            buchung.BU_FREIESFELD2 = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        }
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        Int64 umwand = 0;
                        if (Int64.TryParse(buchung.AltGegenkonto, out umwand))
                        {
                            buchung.AltGegenkonto = buchung.AltGegenkonto;
                        }
                        else
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        #endregion

                        #region Betrag
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Soll EUR", out i))
                        {
                            buchung.BetragSoll = Convert.ToDouble(test[i].Replace("\"", ""), ci);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Haben EUR", out i))
                        {
                            buchung.BetragHaben = Convert.ToDouble(test[i].Replace("\"", ""), ci);
                        }
                        buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        #endregion

                        #region Ignoriere Null Buchungen
                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }

                        #endregion

                        #region Belegnummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beleg-Nr.", out i))
                        {
                            buchung.BELEGNR = test[i].Replace("\"", "");
                        }
                        #endregion

                        #region Buchungstext
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungstext", out i))
                        {
                            buchung.BUCHUNGSTEXT = test[i].Replace("\"", "").Replace(";", "-");
                        }
                        #endregion

                        #region Steuerschlüssel
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("STS", out i))
                        {
                            // The tax key from "STS" is stored raw in BU_FREIESFELD3, without any
                            // conversion.
                            buchung.BU_FREIESFELD3 = test[i].Replace("\"", "");
                        }

                        #endregion

                        #region Alter Saldo Prüfung
                        if (buchung.BU_FREIESFELD1.Equals("0") & buchung.BUCHUNGSTEXT.ToLower().Equals("alter saldo"))
                        {
                            continue;
                        }
                        #endregion

                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    }
                    catch (Exception ex)
                    {
                        if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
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
            Datei.Clear();
        }

        #endregion

        #region Buchungen_Saldenliste_Sachkonten

        /// <summary>
        /// Turns each ledger balance-list row into up to three postings. The first is the opening
        /// balance (SV-Soll minus SV-Haben) in month 1 with key "7", booked against an
        /// opening-balance account. The other two are the year's debit and credit totals, as
        /// separate key "4" postings against the clearing account, dated by
        /// Saldo_LetzterMonat_WjMonat. For example, SV-Soll 500, SV-Haben 200, Ges-Soll 1000 and
        /// Ges-Haben 400 give +300, +1000 and −400.
        /// </summary>
        private void Buchungen_Saldenliste_Sachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                // wj stays 0 and is written to BUCHUNGSKREIS of every posting generated from the
                // row.
                Int32 wj = 0;
                string alt = string.Empty;
                string neu = string.Empty;
                string nebenUnKt = string.Empty;
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Count)
                {
                    try
                    {
                        Int32 result;
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Konto", out result))
                        {
                            if (!string.IsNullOrEmpty(test[result].Replace("\"", "")))
                            {
                                buchung.AltKonto = test[result].Replace("\"", string.Empty);

                                double hilfeKonto;

                                if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                                {
                                    buchung.AltKonto = hilfeKonto.ToString();
                                }
                                bool skip = false;
                                if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                                {
                                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }
                                if (skip)
                                {
                                    continue;
                                }
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }

                                // The resolved old number, new number and UKONTO_KONTO are saved
                                // here, because buchung is replaced by a new object for each
                                // generated posting.
                                alt = buchung.AltKonto;
                                neu = buchung.KONTO;
                                nebenUnKt = buchung.UKONTO_KONTO;
                                // Rows whose mapped account is one of the three opening-balance
                                // accounts generate no postings.
                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
                            }
                            else
                            {
                                continue;
                            }

                        }
                        else
                        {
                            continue;
                        }

                        //8 = Betrag Eröffnung – Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Soll", out result))
                        {
                            saldo.EbSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        //9 = Betrag Eröffnung – Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Haben", out result))
                        {
                            saldo.EbHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        // Rounded to cents; an opening balance of exactly zero produces no opening
                        // posting.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                        if (saldo.EbSaldo != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            // The counter-account is chosen from the old number. If AltKonto ×
                            // Multiplikator_Sachkonten is at most Neu_Skr_Bis_Sachkonten, it is
                            // the ledger opening account. Otherwise, if AltKonto ×
                            // Multiplikator_Personenkonten lies in the customer range, it is the
                            // customer opening account; anything else gets the supplier account.
                            // With multipliers of 1, a ledger top of 9999 and a customer range of
                            // 10000 to 69999: 1200 gets the ledger account, 10001 the customer
                            // account and 70001 the supplier account.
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
                            buchung.BETRAG = saldo.EbSaldo;
                            // The opening posting always falls in fiscal month 1. BuchungsMonat(1)
                            // supplies its date, and BELEGNR joins account and month, for example
                            // "1200_1".
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        //10 = Bewegungsbetrag Soll im GJ
                        //11 = Bewegungsbetrag Haben im GJ
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Soll", out result))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        if (saldo.JvkzSoll != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.JvkzSoll;
                            // Saldo_LetzterMonat_WjMonat receives the WjMonat of the new Buchung
                            // plus faktoren. The month it returns sets the posting date and is
                            // appended to BELEGNR.
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Haben", out result))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        if (saldo.JvkZHaben != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The credit total is negated, so Ges-Haben 400 gives BETRAG −400. It
                            // stays a separate posting from the debit total instead of being
                            // netted with it.
                            buchung.BETRAG = saldo.JvkZHaben * -1;
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult is called on whichever Buchung object was current when the
                        // error occurred. On "OK" the next row follows; otherwise the file stops,
                        // and postings already added stay in place.
                        if (buchung.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
        }

        #endregion

        #region Buchungen_Saldenliste_Debitoren

        /// <summary>
        /// Same three postings per row as for ledger balances, but for the customer balance list.
        /// Numbers are resolved with Ermitteln_Konto_Eindeutig_Personenkonten after the same
        /// skip-list check.
        /// </summary>
        private void Buchungen_Saldenliste_Debitoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                Int32 wj = 0;
                string alt = string.Empty;
                string neu = string.Empty;
                string nebenUnKt = string.Empty;
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Count)
                {
                    try
                    {
                        Int32 result;
                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Konto", out result))
                        {
                            if (!string.IsNullOrEmpty(test[result].Replace("\"", "")))
                            {
                                buchung.AltKonto = test[result].Replace("\"", string.Empty);

                                double hilfeKonto;

                                if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                                {
                                    buchung.AltKonto = hilfeKonto.ToString();
                                }
                                bool skip = false;
                                if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                                {
                                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }
                                if (skip)
                                {
                                    continue;
                                }
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }

                                // Saved before buchung is replaced, exactly as in the ledger
                                // version, so all generated postings share the resolved numbers.
                                alt = buchung.AltKonto;
                                neu = buchung.KONTO;
                                nebenUnKt = buchung.UKONTO_KONTO;
                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region SV-Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Soll", out result))  //8 = Betrag Eröffnung – Soll
                        {
                            saldo.EbSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region SV-Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Haben", out result))   //9 = Betrag Eröffnung – Haben
                        {
                            saldo.EbHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                        if (saldo.EbSaldo != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            // The same range rule picks the opening-balance counter-account from
                            // the old number, so a customer number falling in the ledger range
                            // would get the ledger opening account.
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
                            buchung.BETRAG = saldo.EbSaldo;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        //10 = Bewegungsbetrag Soll im GJ
                        //11 = Bewegungsbetrag Haben im GJ
                        #region JVKZ SOLL
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Soll", out result))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        if (saldo.JvkzSoll != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The debit total is booked positive against the clearing account, and
                            // the credit total below is booked negative.
                            buchung.BETRAG = saldo.JvkzSoll;
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        #region JVKZ HABEN
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Haben", out result))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        if (saldo.JvkZHaben != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.JvkZHaben * -1;
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (buchung.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
        }

        #endregion

        #region Buchungen_Saldenliste_Kreditoren

        /// <summary>
        /// Same three postings per row, built from the supplier balance list with its own column
        /// map; numbers are resolved as personal accounts.
        /// </summary>
        private void Buchungen_Saldenliste_Kreditoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                Int32 wj = 0;
                string alt = string.Empty;
                string neu = string.Empty;
                string nebenUnKt = string.Empty;
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Count)
                {
                    try
                    {
                        Int32 result;
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Konto", out result))
                        {
                            if (!string.IsNullOrEmpty(test[result].Replace("\"", "")))
                            {
                                buchung.AltKonto = test[result].Replace("\"", string.Empty);
                                double hilfeKonto;

                                if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                                {
                                    buchung.AltKonto = hilfeKonto.ToString();
                                }
                                bool skip = false;
                                if (double.TryParse(buchung.AltKonto, out hilfeKonto))
                                {
                                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }
                                if (skip)
                                {
                                    continue;
                                }
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }

                                alt = buchung.AltKonto;
                                neu = buchung.KONTO;
                                nebenUnKt = buchung.UKONTO_KONTO;
                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #region SV-Soll
                        //8 = Betrag Eröffnung – Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Soll", out result))
                        {
                            saldo.EbSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region SV-Haben
                        //9 = Betrag Eröffnung – Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Haben", out result))
                        {
                            saldo.EbHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                        if (saldo.EbSaldo != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            // The range rule is the same as in the other two builders; a supplier
                            // number outside both the ledger and customer ranges gets the supplier
                            // opening account.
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
                            buchung.BETRAG = saldo.EbSaldo;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        //10 = Bewegungsbetrag Soll im GJ
                        //11 = Bewegungsbetrag Haben im GJ
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Soll", out result))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        if (saldo.JvkzSoll != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.JvkzSoll;
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Haben", out result))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        if (saldo.JvkZHaben != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = wj;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = alt;
                            buchung.KONTO = neu;
                            buchung.UKONTO_KONTO = nebenUnKt;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The credit total is negated here as well, giving one positive and
                            // one negative movement posting when both totals are non-zero.
                            buchung.BETRAG = saldo.JvkZHaben * -1;
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (buchung.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
        }

        #endregion

        #region Saldenliste_Sachkonten

        /// <summary>
        /// Builds one Saldo per ledger balance-list row, dated at the fiscal-year end and with the
        /// clearing account as counter-account, and adds it to ListeSaldenSachkonten. In mode 0 it
        /// also adds an "SV" opening posting for every account with a non-zero opening balance that
        /// is not on the skip list. The list is sorted numerically at the end.
        /// </summary>
        private void Saldenliste_Sachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Count)
                {
                    try
                    {
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        Int32 result;

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Konto", out result))
                        {
                            if (!string.IsNullOrEmpty(test[result].Replace("\"", "")))
                            {
                                saldo.AltKonto = test[result].Replace("\"", "");
                                double konto;
                                if (double.TryParse(saldo.AltKonto, out konto))
                                {
                                    saldo.AltKonto = konto.ToString();
                                }

                                // Konverter_Konto_Kontenplan maps the number in the target chart,
                                // and the dotted part is cut off. Only the main account number is
                                // kept for the balance.
                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                ////Unterkonto in der GuV erkannt u. wird geteilt
                                string[] trenner = saldo.KONTO.Split('.');
                                if (trenner.Length > 1)
                                {
                                    saldo.KONTO = trenner[0];
                                }

                                // NEU_KontoNummernErweiternKonto receives the numeric KONTO and
                                // the old number. A non-numeric KONTO throws here, and ErrorResult
                                // then handles the row.
                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Bezeichnung
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Bezeichnung", out result))
                        {
                            saldo.BEZEICHNUNG = test[result].Replace("\"", "");
                        }

                        #endregion

                        #region SV-Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Soll", out result))
                        {
                            saldo.EbSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region SV-Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Haben", out result))
                        {
                            saldo.EbHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        #region JVKZ SOLL
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Soll", out result))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                            // The year's debit total also fills Soll12, and the credit total below
                            // fills Haben12, with the same values.
                            saldo.Soll12 = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region JVKZ HABEN
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Haben", out result))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                            saldo.Haben12 = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        // For example, EbSaldo 300, Ges-Soll 1000 and Ges-Haben 400 give
                        // JahrBewegung 600 and EndSaldo 900, both rounded to cents.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // The balance is added before the skip check, so an account on the skip
                        // list still appears in ListeSaldenSachkonten; the check only suppresses
                        // its opening posting.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);

                        // Mode 0 only, since in mode 1 Buchungen_Saldenliste_Sachkonten has
                        // already created the opening posting.
                        if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            Buchung buchungSv = new Buchung();
                            buchungSv.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungSv.WjMonat = 1;
                            buchungSv.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungSv.AltKonto = saldo.AltKonto;
                            buchungSv.KONTO = saldo.KONTO;

                            bool skip = false;
                            double hilfeKonto;
                            if (double.TryParse(buchungSv.AltKonto, out hilfeKonto))
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungSv.AltKonto).ToString());
                            }
                            else
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                            }
                            if (skip)
                            {
                                continue;
                            }

                            // The opening posting carries voucher "SV", the ledger opening account
                            // as counter-account, key "7" and the opening balance as amount, dated
                            // at the fiscal-year start.
                            buchungSv.BELEGNR = "SV";
                            buchungSv.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            buchungSv.BUCHUNGSSL = "7";
                            buchungSv.BELEGDATUM = buchungSv.BUCHUNGSDATUMTAG;
                            buchungSv.BETRAG = saldo.EbSaldo;
                            buchungSv.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungSv);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (saldo.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
            // Ledger balances are sorted by the numeric value of KONTO.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        #endregion

        #region Saldenliste_Debitoren

        /// <summary>
        /// Same as the ledger balance reader, but for the customer balance list. There is no
        /// skip-list check before the opening posting, and the counter-account is the customer
        /// opening account.
        /// </summary>
        private void Saldenliste_Debitoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Count)
                {
                    try
                    {
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        Int32 result;

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Konto", out result))
                        {
                            if (!string.IsNullOrEmpty(test[result].Replace("\"", "")))
                            {
                                saldo.AltKonto = test[result].Replace("\"", "");
                                double konto;
                                if (double.TryParse(saldo.AltKonto, out konto))
                                {
                                    saldo.AltKonto = konto.ToString();
                                }

                                // Customer numbers are mapped here with
                                // Konverter_Konto_Kontenplan, the same call the ledger balances
                                // use, and any dotted part is cut off.
                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                ////Unterkonto in der GuV erkannt u. wird geteilt
                                string[] trenner = saldo.KONTO.Split('.');
                                if (trenner.Length > 1)
                                {
                                    saldo.KONTO = trenner[0];
                                }

                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Bezeichnung
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Bezeichnung", out result))
                        {
                            saldo.BEZEICHNUNG = test[result].Replace("\"", "");
                        }

                        #endregion

                        #region SV-Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Soll", out result))
                        {
                            saldo.EbSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }

                        #endregion

                        #region SV-Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Haben", out result))
                        {
                            saldo.EbHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        #region JVKZ SOLL
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Soll", out result))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                            saldo.Soll12 = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region JVKZ HABEN
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Haben", out result))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                            saldo.Haben12 = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // Added to ListeSaldenDebitoren before the optional opening posting, so
                        // every valid row appears in the balance list.
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);

                        if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            Buchung buchungSv = new Buchung();
                            buchungSv.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungSv.WjMonat = 1;
                            buchungSv.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungSv.AltKonto = saldo.AltKonto;
                            buchungSv.KONTO = saldo.KONTO;
                            buchungSv.BELEGNR = "SV";
                            // In mode 0 the opening posting for a customer balance always uses the
                            // customer opening account as counter-account.
                            buchungSv.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            buchungSv.BUCHUNGSSL = "7";
                            buchungSv.BELEGDATUM = buchungSv.BUCHUNGSDATUMTAG;
                            buchungSv.BETRAG = saldo.EbSaldo;
                            buchungSv.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungSv);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (saldo.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
            // Customer balances are sorted by the numeric value of KONTO.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        #endregion

        #region Saldenliste_Kreditoren

        /// <summary>
        /// Same as the customer balance reader, with the supplier column map, ListeSaldenKreditoren
        /// and the supplier opening account.
        /// </summary>
        private void Saldenliste_Kreditoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> Datei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            Int32 counter = 0;
            foreach (String[] test in Datei)
            {
                #region Definitionen
                counter++;
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();
                #endregion

                if (test.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Count)
                {
                    try
                    {
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        Int32 result;

                        #region Konto
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Konto", out result))
                        {
                            if (!string.IsNullOrEmpty(test[result].Replace("\"", "")))
                            {
                                saldo.AltKonto = test[result].Replace("\"", "");
                                double konto;
                                if (double.TryParse(saldo.AltKonto, out konto))
                                {
                                    saldo.AltKonto = konto.ToString();
                                }

                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                ////Unterkonto in der GuV erkannt u. wird geteilt
                                string[] trenner = saldo.KONTO.Split('.');
                                if (trenner.Length > 1)
                                {
                                    saldo.KONTO = trenner[0];
                                }

                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                        #endregion

                        #region Bezeichnung
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Bezeichnung", out result))
                        {
                            saldo.BEZEICHNUNG = test[result].Replace("\"", "");
                        }

                        #endregion

                        #region SV-Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Soll", out result))
                        {
                            saldo.EbSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region SV-Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Haben", out result))
                        {
                            saldo.EbHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        #region JVKZ SOLL
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Soll", out result))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                            saldo.Soll12 = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        #region JVKZ HABEN
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Haben", out result))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                            saldo.Haben12 = Convert.ToDouble(test[result].Replace("\"", ""), ci);
                        }
                        #endregion

                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        // Year-end balance equals opening balance plus debit total minus credit
                        // total, each rounded to cents, as for ledger and customer balances.
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);

                        if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            Buchung buchungSv = new Buchung();
                            buchungSv.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungSv.WjMonat = 1;
                            buchungSv.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungSv.AltKonto = saldo.AltKonto;
                            buchungSv.KONTO = saldo.KONTO;
                            buchungSv.BELEGNR = "SV";
                            // In mode 0 the supplier opening posting always books against the
                            // supplier opening account.
                            buchungSv.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchungSv.BUCHUNGSSL = "7";
                            buchungSv.BELEGDATUM = buchungSv.BUCHUNGSDATUMTAG;
                            buchungSv.BETRAG = saldo.EbSaldo;
                            buchungSv.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungSv);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (saldo.ErrorResult(ex, counter).ToString() == "OK")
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
            Datei.Clear();
            // Supplier balances are sorted by the numeric value of KONTO.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        #endregion
        #endregion
    }
}
