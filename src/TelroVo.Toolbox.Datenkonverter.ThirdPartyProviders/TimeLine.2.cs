/*
 * Recognises one kind of third-party export and reads its accounts and postings into the
 * converter's shared import object. CanConvert accepts a file list only if it holds index.xml,
 * kontostammdaten.csv and buchungsbelege_kontierungen.csv. MandantenstammAusWirtschaftsjahr then
 * fills a single Mandantenstamm from index.xml, kontostammdaten.csv and any dtb_mandant2.csv.
 * DatenEinlesen finds the CSV files, calls DatenfelderErmitteln to map column names to positions,
 * and then calls Konten and Verrechnungskonto_Buchungen. Those two methods read each column only
 * through the dictionaries that DatenfelderErmitteln fills, so that method must run first. Most
 * row errors open a dialog that lets the user skip the row or stop.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using ToolBox = TelroVo.Toolbox.Common.Ausgabe.Debug;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
   /// <summary>
   /// Implements IThirdPartyProvider. Apart from the four settable properties, each member answers
   /// the caller from constants or from the files under the paths it is given.
   /// </summary>
   internal class TimeLine : IThirdPartyProvider
{
        // ##############################################################################################
        #region Eigenschaften
        public string Aufbereitungsart => @"Verrechnungskonto";

        /// <summary>
        /// This, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and encoding are the only
        /// members with setters, so they are the only ones a caller can change.
        /// </summary>
        public bool Automatically { get; set; } = false;

        public bool cbx_Aufbereitung_Enabled { get; set; } = false;

        public bool Buchungskreisverwaltung { get; set; } = false;

        /// <summary>
        /// The getter-only flags below are constants. For example, Mandant is reported checked but
        /// not enabled, while OpListen, SaldenListen and Anlagenbuchhaltung are reported neither
        /// enabled nor checked.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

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

        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }

        /// <summary>
        /// Always true for this provider. It is one of the constant answers given through the
        /// interface.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        /// <summary>
        /// The prefix values are fixed at 0, and every prefix switch above is off.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        public string NameDerKlasse
        {
            // TimeLine does not override ToString, so this returns the full type name. Callers
            // take Split('.').Last() of it, so
            // "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.TimeLine" becomes "TimeLine" as
            // the provider name.
            get { return ToString(); }
        }

        /// <summary>
        /// Code page 1252 is used for File.ReadAllLines on kontostammdaten.csv and is passed to
        /// Faktoren.PrepareData for both CSV imports. If it is changed, characters such as "ä" may
        /// decode differently, and prefix tests like "saldenvorträge sachkonten" would then stop
        /// matching.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        #endregion
        // ##############################################################################################

        #region Filter für Einstellungen
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Only the file name of each entry is compared, in lower case, so directory parts and
            // letter case in the list do not matter.
            string strSachKontenBlau = "kontostammdaten.csv";
            string strOpListen = "buchungsbelege_kontierungen.csv";
            string strIndex = "index.xml";

            bool KontostammDatenVorhanden = false;
            bool OpListenVorhanden = false;
            bool IndexVorhanden = false;

            foreach (string strDatei in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(strDatei);

                // The checks are independent ifs, so one name can set only its own flag, and
                // repeated names change nothing.
                if (fi.Name.ToLower().Equals(strOpListen))
                    OpListenVorhanden = true;
                if (fi.Name.ToLower().Equals(strSachKontenBlau))
                    KontostammDatenVorhanden = true;
                if (fi.Name.ToLower().Equals(strIndex))
                    IndexVorhanden = true;
            }
            // The non-short-circuit & still needs all three flags. An empty list, or a list
            // missing any one of the three names, returns false.
            return OpListenVorhanden & KontostammDatenVorhanden & IndexVorhanden;
        }

        #endregion

        /// <summary>
        /// Builds a new one-entry list on every call. SetControls compares provider names against
        /// this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> liste = new List<string>
            {
                "Timeline"
            };

            return liste;
        }

        /// <summary>
        /// Uses an exact, case-sensitive comparison, so "Timeline" matches but "TimeLine" (the
        /// class-name form from NameDerKlasse) does not. A null or unknown name returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            EmbeddedProvider();
            foreach (string provider in EmbeddedProvider())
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
        /// All steps write into the one mandantenstamm object. The returned list is empty when no
        /// index.xml is found or the user does not confirm the error dialog. It has one entry with
        /// Result false for several index.xml files or a failed Personen_Laengen check, and
        /// otherwise one filled entry.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum,
            string ErkennungArt, Faktoren faktoren)
        {
            Analyse _analyse = new Analyse();
            List<Mandantenstamm> Liste = new List<Mandantenstamm>();
            FileInfo fileInfo;
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            Dictionary<string, int> dictMandantenstamm = new Dictionary<string, int>();

            // Only the exact value "manuell" triggers the manual folder check. Any other
            // ErkennungArt, including null, is treated as already valid.
            if (ErkennungArt == "manuell")
            {
                _analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                // Compares the string forms of the dialog results. Any answer other than OK falls
                // through to the final return with an empty list.
                if (_analyse.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandantenstamm.Mandantennummer = String.Empty;
                    Liste.Add(mandantenstamm);
                    return Liste;
                }
            }
            else
            {
                List<string> _liste = new List<string>();

                // Searches PathZeitraum and all subfolders. More than one index.xml means the
                // folder holds more than one export, and this method handles only one.
                _liste = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower()
                    , SearchOption.AllDirectories).ToList();

                if (_liste.Count > 1)
                {
                    // The dialog result is not used. The entry is marked failed either way, so the
                    // caller always gets a list with one entry that has Result false.
                    mandantenstamm.Error_AnzahlJahre_Result(_liste.Count, NameDerKlasse.Split('.').Last()).ToString();
                    _liste.Clear();
                    // die Rückgabe muss hier ein Listeneintrag mit result = false sein
                    mandantenstamm.Mandantennummer = String.Empty;
                    mandantenstamm.Result = false;
                    Liste.Add(mandantenstamm);
                    return Liste;
                }
                else
                if (_liste.Count == 1)
                {
                    // With exactly one hit, the folder holding index.xml becomes PathOriginalFibu,
                    // and both XML passes below read that same file.
                    string path = _liste.FirstOrDefault();

                    if (File.Exists(path))
                    {
                        fileInfo = new FileInfo(path);
                        string strOrdnerIndex = fileInfo.Directory.Name;
                        List<string> Mandantendaten = new List<string>();
                        // index.xml öffnen und den entsprechenden Knoten finden
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.Load(fileInfo.FullName);

                        // Every DataSupplier element is processed, but each pass overwrites the
                        // same fields, so the last element's values win.
                        XmlNodeList MandantenstammElemente = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < MandantenstammElemente.Count; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones. For
                            // example, "<Name>A</Name><Location>B</Location>" becomes
                            // "<Name>A<Name><Location>B<Location>". This also removes any slash
                            // inside the values.
                            Mandantendaten.Add(MandantenstammElemente[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < Mandantendaten.Count; i++)
                        {
                            string[] seperator = { "<Name>", "<Location>", "<Comment>" };
                            // Splitting the example on the three tags gives ["", "A", "", "B",
                            // ""]. Index 1 is the name and index 3 the location, so Name must come
                            // first and Location next. Otherwise the indexes shift or go out of
                            // range.
                            string[] strstrErgebnis = Mandantendaten[i].Split(seperator, StringSplitOptions.None);

                            // The escaped ampersand from InnerXml is written as the word "und" in
                            // Name1 and Kurzbezeichnung.
                            string NameMandant = strstrErgebnis[1].Replace("&amp;", "und");
                            string OrtMandant = strstrErgebnis[3];
                            mandantenstamm.Name1 = NameMandant;
                            mandantenstamm.Kurzbezeichnung = NameMandant;
                            mandantenstamm.Ort = OrtMandant;

                            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;
                        }
                    }

                    // Second pass over the same index.xml to find the fiscal period. Anything that
                    // fails in it is shown in a message box, and the method then continues with
                    // kontostammdaten.csv.
                    if (File.Exists(path))
                    {
                        try
                        {
                            List<string> _zeitraum = new List<string>();
                            fileInfo = new FileInfo(path);
                            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                            XmlDocument xDoc = new XmlDocument();
                            try
                            {
                                xDoc.Load(fileInfo.FullName);
                                XmlNodeList URLNodes = xDoc.DocumentElement.GetElementsByTagName("URL");
                                // Collects the text of every URL element and sorts it
                                // alphabetically, so the first usable period comes from the
                                // alphabetically first file name, not from document order.
                                for (int i = 0; i <= URLNodes.Count - 1; i++)
                                {
                                    _zeitraum.Add(URLNodes[i].InnerXml);
                                }

                                // A load or read error here is swallowed. _zeitraum then stays
                                // empty or partial, and no period is found.
                                _zeitraum = _zeitraum.OrderBy(q => q).ToList();
                            }
                            catch (Exception)
                            {
                            }

                            Zeitraum zeitraum = new Zeitraum();
                            List<Zeitraum> _ListeZeitraum = new List<Zeitraum>();

                            XmlDocument xDoc1 = new XmlDocument();
                            // This load is outside the inner try, so an XML error here goes to the
                            // outer catch and its message box.
                            xDoc1.Load(fileInfo.FullName);
                            XmlNodeList nodes = xDoc1.DocumentElement.SelectNodes("//Media//Table");
                            try
                            {

                                for (int i = 0; i < _zeitraum.Count; i++)
                                {
                                    foreach (XmlNode node in nodes)
                                    {
                                        // For each sorted URL, looks for Table elements whose URL
                                        // text is exactly equal. Only those tables' Validity
                                        // children are read.
                                        if ((node.SelectSingleNode("URL").InnerText ?? "") == (_zeitraum[i] ?? ""))
                                        {
                                            XmlNode node1 = node.SelectSingleNode("Validity");
                                            if (node1 != null)
                                            {
                                                try
                                                {
                                                    // Takes the first Validity child that has both From
                                                    // and To. A child missing either one throws and is
                                                    // skipped by continue, and break stops after the
                                                    // first complete pair.
                                                    foreach (XmlNode childrenNode in node1.ChildNodes)
                                                    {
                                                        zeitraum = new Zeitraum();

                                                        zeitraum.Datei = _zeitraum[i];
                                                        try
                                                        {
                                                            zeitraum.Anfang = childrenNode.SelectSingleNode("From").InnerText;
                                                            zeitraum.Ende = childrenNode.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception)
                                                        {
                                                            continue;
                                                        }
                                                        _ListeZeitraum.Add(zeitraum);
                                                        break;
                                                    }
                                                }
                                                catch (Exception)
                                                {
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }

                            List<string> Zeile = new List<string>();

                            // Only the first collected period is used, and it is joined as
                            // "From;To" and split again below. If none was found, the WjBeginn and
                            // WjEnde fields stay as they were.
                            if (_ListeZeitraum.Count > 0)
                            {
                                foreach (Zeitraum z in _ListeZeitraum)
                                {
                                    Zeile.Add(z.Anfang + ";" + z.Ende);
                                    break;
                                }

                                string[] zeile0 = Zeile[0].Split(';');

                                string[] formats = {"dd/MM/yyyy", "M/d/yyyy h:mm tt",
                                       "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                       "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt",
                                       "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                       "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"};
                                DateTime parsedDate;
                                // Under de-DE the "/" in "dd/MM/yyyy" stands for the culture's
                                // date separator. So "01.01.2019" parses, and the fixed substrings
                                // give day "01", month "01" and year "2019". If parsing fails, the
                                // text is read as yyyyMMdd: "20191231" gives day "31", month "12",
                                // year "2019" and WjEnde "31.12.2019".
                                if (DateTime.TryParseExact(zeile0[0], formats,
                                                    new CultureInfo("de-DE"),
                                                    DateTimeStyles.None, out parsedDate))
                                {
                                    mandantenstamm.WjBeginn = zeile0[0];
                                    mandantenstamm.WjBeginnTag = zeile0[0].Substring(0, 2);
                                    mandantenstamm.WjBeginnMonat = zeile0[0].Substring(3, 2);
                                    mandantenstamm.WjBeginnJahr = zeile0[0].Substring(6, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjEnde = zeile0[1];
                                    mandantenstamm.WjEndeTag = zeile0[1].Substring(0, 2);
                                    mandantenstamm.WjEndeMonat = zeile0[1].Substring(3, 2);
                                    mandantenstamm.WjEndeJahr = zeile0[1].Substring(6, 4);
                                }
                                else
                                {
                                    //20190101
                                    mandantenstamm.WjBeginnTag = zeile0[0].Substring(6, 2);
                                    mandantenstamm.WjBeginnMonat = zeile0[0].Substring(4, 2);
                                    mandantenstamm.WjBeginnJahr = zeile0[0].Substring(0, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjEndeTag = zeile0[1].Substring(6, 2);
                                    mandantenstamm.WjEndeMonat = zeile0[1].Substring(4, 2);
                                    mandantenstamm.WjEndeJahr = zeile0[1].Substring(0, 4);
                                    mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                }

                            }
                        }
                        catch (Exception e)
                        {
                            // Shows the exception text as information only. The method then goes
                            // on to the account data with whatever period fields were set.
                            MessageBox.Show(e.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }

                    // kontostammdaten.csv öffnen
                    try
                    {
                        List<string> _fileList = new List<string>();
                        List<string> _listKontostammdaten = new List<string>();
                        List<int> _listLaengePersonenkonten = new List<int>();
                        List<int> _listLaengePersonenkontenDebitoren = new List<int>();
                        List<int> _listLaengePersonenkontenKreditoren = new List<int>();

                        // Searches recursively, but only the first kontostammdaten.csv found is
                        // read.
                        _fileList = Directory.EnumerateFiles(PathZeitraum, "kontostammdaten.csv".ToLower()
                            , SearchOption.AllDirectories).ToList();
                        if (_fileList.Count > 0)
                        {
                            // Column positions are zero-based: 1 holds the account number, 2 the
                            // account type, and 3 the description used for the prefix searches.
                            // Only rows of type "1" are searched.
                            int field = 3;
                            int fieldNumber = 1;
                            string strBank = String.Empty;
                            string strForderungen = String.Empty;
                            string strTransit = String.Empty;
                            string strKasse = String.Empty;
                            string strEDV = String.Empty;
                            string strSaldovortraege = String.Empty;
                            string strVerbindlichkeiten = String.Empty;

                            // Each search loop below re-splits every line and stops at the first
                            // row whose lower-case description starts with its prefix. A line with
                            // fewer than four fields throws, and the catch below reports it.
                            _listKontostammdaten = File.ReadAllLines(_fileList[0], encoding).ToList();

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("bank"))
                                {
                                    strBank = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    // Converting through Int64 drops leading zeros, so "01200"
                                    // (quotes removed) becomes "1200". A non-numeric number throws
                                    // FormatException, which is caught at the end of this block.
                                    strBank = Convert.ToString(Convert.ToInt64(strBank));
                                    break;
                                }
                            }

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                                {
                                    strForderungen = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    strForderungen = Convert.ToString(Convert.ToInt64(strForderungen));
                                    break;
                                }
                            }

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    strTransit = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    strTransit = Convert.ToString(Convert.ToInt64(strTransit));
                                    break;
                                }
                            }

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("kasse"))
                                {
                                    strKasse = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    strKasse = Convert.ToString(Convert.ToInt64(strKasse));
                                    break;
                                }
                            }

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("edv"))
                                {
                                    strEDV = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    strEDV = Convert.ToString(Convert.ToInt64(strEDV));
                                    break;
                                }
                            }

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                                {
                                    strSaldovortraege = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    strSaldovortraege = Convert.ToString(Convert.ToInt64(strSaldovortraege));
                                    break;
                                }
                            }

                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "1" & _listKontostammdaten[i].Split(';').ElementAt(field).Replace(@"""", String.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                {
                                    strVerbindlichkeiten = _listKontostammdaten[i].Split(';').ElementAt(fieldNumber).Replace(@"""", String.Empty);
                                    strVerbindlichkeiten = Convert.ToString(Convert.ToInt64(strVerbindlichkeiten));
                                    break;
                                }
                            }

                            // Any account whose prefix was not found is passed as an empty string.
                            mandantenstamm.SkrParameter(mandantenstamm, strBank, strForderungen, strTransit,
                                strKasse, strEDV, strSaldovortraege, strVerbindlichkeiten);

                            // Set only when a kontostammdaten.csv was found. Without the file, the
                            // type-"1" values are never determined.
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }

                        // With no file, the list is empty and no lengths are collected, but
                        // Personen_Laengen below is still called with the empty lists.
                        if (_listKontostammdaten.Count > 0)
                        {
                            for (int i = 0; i < _listKontostammdaten.Count; i++)
                            {
                                // Only rows of type "2" (debtor) or "3" (creditor) count as
                                // personal accounts.
                                if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "2" ||
                                    _listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower() == "3")
                                {
                                    // Uses the account number from column 1 and ignores empty
                                    // values.
                                    string strKonto = _listKontostammdaten[i].Split(';').ElementAt(1).Replace(@"""", String.Empty);
                                    if (!String.IsNullOrEmpty(strKonto))
                                    {
                                        // Double parsing normalises the number before its length
                                        // is taken. For example, "0010001" becomes "10001" and
                                        // counts as length 5.
                                        if (Double.TryParse(strKonto, out double doubleKonto))
                                        {
                                            strKonto = doubleKonto.ToString();
                                        }

                                        // Type "2" lengths go to the Debitoren list and type "3"
                                        // to the Kreditoren list. Every length is also added to
                                        // the combined list.
                                        if (_listKontostammdaten[i].Split(';').ElementAt(2).Replace(@"""", String.Empty).ToLower().Equals("2"))
                                        {
                                            _listLaengePersonenkontenDebitoren.Add(strKonto.Length);
                                        }
                                        else  // Kreditoren
                                        {
                                            _listLaengePersonenkontenKreditoren.Add(strKonto.Length);
                                        }
                                        _listLaengePersonenkonten.Add(strKonto.Length);
                                    }
                                }
                            }
                        }

                        // Längen_ Personenkonten ermitteln
                        mandantenstamm.Personen_Laengen(mandantenstamm, _listLaengePersonenkontenDebitoren,
                        _listLaengePersonenkontenKreditoren, _listLaengePersonenkonten);

                        // Personen_Laengen can clear Result. In that case the method returns one
                        // entry with an empty Mandantennummer and skips the dtb_mandant2.csv step.
                        if (!mandantenstamm.Result)
                        {
                            mandantenstamm.Mandantennummer = String.Empty;
                            Liste.Add(mandantenstamm);
                            return Liste;
                        }

                        // Art_Laenge_Personenkonten is marked "ermittelt" only if Personen_Laengen
                        // produced a length.
                        if (!String.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                        {
                            mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                        }

                        _listLaengePersonenkonten.Clear();
                        _fileList.Clear();
                        _listKontostammdaten.Clear();

                    }
                    catch (Exception _e)
                    {
                        MessageBox.Show(_e.Message, "Hinweis Kontostammdaten", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    //dtb_mandant2.csv
                    //prüfen ob gespeicherte Mandantenstammdaten zum Wirtschaftsjahr
                    _liste = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv",
                        SearchOption.AllDirectories).ToList();

                    // Every dtb_mandant2.csv found anywhere below PathZeitraum is passed on to
                    // MandantenstammGespeichert.
                    if (_liste.Count > 0)
                    {
                        mandantenstamm.MandantenstammGespeichert(mandantenstamm, _liste);
                    }

                    // zur Liste hinzufügen
                    Liste.Add(mandantenstamm);
                }
            }
            return Liste;
        }


        /// <summary>
        /// The order matters: files are located first, then the column maps are built, then
        /// accounts are imported before postings. Each step writes into thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            string strSachKontenBlau = String.Empty;
            string strOpListen = String.Empty;

            // Scans every CSV below Path_Import. If several files share one of the two names, the
            // last one enumerated is used.
            foreach (string filepath in Directory.EnumerateFiles(faktoren.Path_Import,
                    "*.csv", SearchOption.AllDirectories))
            {
                fi = new FileInfo(filepath);

                String FileName = fi.Name.ToLower();

                if (FileName.Equals("kontostammdaten.csv"))
                {
                    // The account file is read if any of Sachkonten, Debitoren or Kreditoren is
                    // checked. Konten then imports every account type in it, whichever of these
                    // flags was set.
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                        strSachKontenBlau = fi.FullName;
                }
                else if (FileName.Equals("buchungssaetze_gdpdu.csv"))
                {
                    // The booking file is used only when Chk_Buchungen is set. A file named
                    // buchungsbelege_kontierungen.csv is not picked up here.
                    if (faktoren.Chk_Buchungen)
                        strOpListen = fi.FullName;
                }
            }
            // Dictionarys erstellen mit den entsprechenden Positionen aus der index.xml
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // An empty path means the file was missing or its checkbox was off, and that import
            // step is skipped.
            if (!String.IsNullOrEmpty(strSachKontenBlau))
            {
                Konten(strSachKontenBlau, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(strOpListen))
            {
                Verrechnungskonto_Buchungen(strOpListen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Rebuilds both column maps from scratch on every call, so values from an earlier import
        /// do not remain.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            string strIndex = @"index.xml";

            List<string> fileList = new List<string>();
            // index.xml is looked up only in the folder of the first buchungssaetze_gdpdu.csv.
            // Without that file, neither map is filled, no message appears, and Konten skips every
            // row because "kto" is missing.
            fileList = Directory.EnumerateFiles(faktoren.Path_Import, "buchungssaetze_gdpdu.csv".ToLower()
                , SearchOption.AllDirectories).ToList();

            if (fileList.Count > 0)
            {
                // A DirectoryInfo built from the file path has the file's own folder as its
                // Parent.
                DirectoryInfo subDir = new DirectoryInfo(fileList.First());
                subDir = subDir.Parent;

                if (File.Exists(Path.Combine(subDir.FullName, strIndex)))
                {
                    XmlDocument xmlDoc = new XmlDocument();

                    try
                    {
                        xmlDoc.Load(Path.Combine(subDir.FullName, strIndex));

                        // Each Media/Table entry is checked against both CSV names by a
                        // case-insensitive substring match on its URL. One table can fill both
                        // maps.
                        foreach (XmlNode node in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The children of VariableLength are taken in document order, and
                            // their position becomes the CSV column index used in Zeile[index].
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontostammdaten.csv"))
                            {
                                XmlNode node1 = node.SelectSingleNode("VariableLength");
                                {
                                    try
                                    {
                                        int i = 0;
                                        // A missing VariableLength element throws here. The catch
                                        // then moves on to the next Table without checking this
                                        // one for the booking file.
                                        foreach (XmlNode childrenNode in node1.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();
                                            try
                                            {
                                                // A child without a Name element is skipped before i
                                                // is incremented, so it uses no column position.
                                                datenfeld.Feld = childrenNode.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                continue;
                                            }

                                            // If a name appears twice, the first position is kept,
                                            // but i still advances. For example, names "kto",
                                            // "bez1", "kto" give kto→0 and bez1→1, and the third
                                            // column is unmapped.
                                            if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                            {
                                                thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, i);
                                            }
                                            i++;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        continue;
                                    }
                                }
                            }

                            // Same mapping as above, but for the booking columns that
                            // Verrechnungskonto_Buchungen reads by name (kto, ktoart, ggkto,
                            // periode, bel_datum and the amount fields).
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungssaetze_gdpdu.csv"))
                            {
                                XmlNode node1 = node.SelectSingleNode("VariableLength");
                                {
                                    try
                                    {
                                        int i = 0;
                                        foreach (XmlNode childrenNode in node1.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();
                                            try
                                            {
                                                datenfeld.Feld = childrenNode.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                continue;
                                            }

                                            if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                            {
                                                thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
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
                    }
                    catch (Exception _e)
                    {
                        // Any load or XPath error ends the scan. The maps keep the entries added
                        // before the failure, and the user sees this error text.
                        MessageBox.Show(_e.Message + Environment.NewLine + Environment.NewLine +
                            "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
                            Environment.NewLine + Environment.NewLine +
                            "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml",
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // The booking file exists but has no index.xml beside it, so both maps stay
                    // empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                fileList.Clear();
            }
        }

        /// <summary>
        /// Turns each row of kontostammdaten.csv into a Sachkonto or a Debitoren/Kreditoren
        /// Personenkonto. Columns are found by name through Dict_Kontenplan.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The line counter starts at 1 for the first returned row and is used only in error
            // dialogs.
            List<string[]> ListeImportDaten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int line = 0;

            foreach (string[] Zeile in ListeImportDaten)
            {
                int index;
                string strKtoArt = String.Empty;

                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                line++;

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // A row is skipped entirely when the map has no "kto" column.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("kto", out index))
                    {
                        sachkonto.AltKonto = Zeile[index].Replace("\"", "");

                        // Normalises the old number through double, so "0001200" becomes "1200"
                        // before conversion.
                        if (Double.TryParse(sachkonto.AltKonto, out double doubleKonto))
                        {
                            sachkonto.AltKonto = doubleKonto.ToString();
                        }

                        // Converts the old account number to the new chart. If the result is not
                        // numeric, the row is always skipped. Without KrWechselAktiv it is also
                        // marked Abgelehnt and added to the static
                        // Liste_Hinweis_Konten_Kontenplan.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!Double.TryParse(sachkonto.KONTO, out doubleKonto))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                continue;
                            }

                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // Without a "bez1" column, both descriptions stay empty.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("bez1", out index))
                    {
                        sachkonto.KURZBEZ = Zeile[index].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = Zeile[index].Replace("\"", "");
                    }

                    // SKR03 Automatismus; wertet automatisch erweiterte Kontonummern als Unterkonten
                    string[] array = sachkonto.KONTO.Split('.');
                    {
                       
                        // A converted number with a dot, such as "1200.5", becomes account "1200".
                        // "5" goes to UnterkontoSachkontoErmitteln together with the description,
                        // and the Sachkonto's own descriptions are then cleared.
                        if (array.Length > 1)
                        {
                            sachkonto.KONTO = array[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, array[1], sachkonto.BEZEICHNUNG, array[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }
                        
                    }

                    // Type "0" rows are dropped. If the "ktoart" column is missing, strKtoArt
                    // stays empty, the row takes the Personenkonto path below, and it is added to
                    // neither list.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("ktoart", out index))
                    {
                        strKtoArt = Zeile[index].Replace("\"", "");
                        if (strKtoArt == "0")
                        {
                            continue;
                        }
                    }

                    // Type "1" becomes a Sachkonto. Its number is extended only if it parses as a
                    // number, and an Unterkonto is added only when its SATZARTUKTO equals "UK".
                    if (strKtoArt == "1")
                    {
                        sachkonto.TypKonto = "S";

                        if (Double.TryParse(sachkonto.KONTO, out double doubleKonto))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);

                        }
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        if (unterkonto.SATZARTUKTO=="UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    else
                    {
                        // The Personenkonto reuses the number and descriptions already worked out
                        // on the Sachkonto object.
                        personenkonto.AltKonto = sachkonto.AltKonto;
                        personenkonto.KONTO = sachkonto.KONTO;

                        if (Double.TryParse(personenkonto.KONTO, out double doubleKonto))
                        {
                            // With a multiplier above 1, for example 10, account 10001 becomes
                            // 100010 before the range check.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The number must lie from Neu_Skr_Von_Debitoren to
                            // Neu_Skr_Bis_Kreditoren inclusive. If the user confirms, an
                            // out-of-range account is recorded as a hint and skipped. Any other
                            // answer ends the import, and the sorting below does not run.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren | Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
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

                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("bez2", out index))
                        {
                            personenkonto.BEZEICHNUNG2 = Zeile[index].Replace("\"", "");
                        }

                        // Type "2" goes to Debitoren and "3" to Kreditoren. Any other non-"1" type
                        // is dropped here.
                        if (strKtoArt == "2")
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        }
                        else if (strKtoArt == "3")
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        }
                    }
                }
                catch (Exception _e)
                {
                    // The dialog decides the outcome: OK skips only this row, and any other answer
                    // ends the method without sorting the lists.
                    if (sachkonto.ErrorResult(_e, line).ToString() == DialogResult.OK.ToString())
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Sorts whole lists, including entries added before this call. This runs outside the
            // row try/catch, so every KONTO must parse as an Int64 or the exception goes to the
            // caller.
            ListeImportDaten.Clear();

            // Sortierung Listen nach KTO
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads buchungssaetze_gdpdu.csv row by row into Buchung objects. Each one is booked
        /// against a fixed counter account or a Saldenvortrag account, and the original counter
        /// account is kept only in the free fields.
        /// </summary>
        private void Verrechnungskonto_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules, so "1234.56" or "-150.25" use a decimal point.
            // With thousands allowed, "1,234.50" reads as 1234.5.
            CultureInfo enInfo = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> ListeImportDaten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zeile = 0;

            foreach (string[] Zeile in ListeImportDaten)
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                string strKtoArt0 = String.Empty;
                string strGGKTO_Bezeichung = String.Empty;
                
                zeile++;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // KTOART wird vorher definiert
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktoart", out int index))
                    {
                        // The account type is read first because the length cut below applies only
                        // to type "1".
                        strKtoArt0 = Zeile[index].Replace(@"""", "").Replace(";", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("kto", out index))
                    {
                        buchung.AltKonto = Zeile[index].Replace("\"", "");

                        // Normalises the old number, for example "000450" to "450".
                        if (Double.TryParse(buchung.AltKonto, out double doubleKonto))
                        {
                            buchung.AltKonto = doubleKonto.ToString();
                        }

                        //bezüglich Sachkontenlänge das Konto auf die eingestellte Länge kürzen
                        if (strKtoArt0 == "1" && buchung.AltKonto.Count() > faktoren.Neu_Skr_Laenge_Sachkonten )
                        {
                            // With Neu_Skr_Laenge_Sachkonten 4, a type-"1" account "120000" is cut
                            // to "1200". Personal accounts keep their full length.
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Neu_Skr_Laenge_Sachkonten));
                        }

                        // Numeric accounts are checked in Int64 form and anything else as raw
                        // text. Accounts on the skip list drop the whole row.
                        bool skipKonto = false;
                        if (Double.TryParse(buchung.AltKonto, out doubleKonto))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (skipKonto)
                        {
                            continue;
                        }

                        // Ermitteln_Konto gets the Unterkonto object and decides on rejection.
                        // Rejected rows are collected in the static Liste_Hinweis_Konten_Buchungen
                        // rather than in ListeBuchung. A row without a "kto" column is skipped.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();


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

                    //GegenKto nachholen
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ggkto", out index))
                    {
                        // The raw counter account goes to BU_FREIESFELD1 and its converted form to
                        // BU_FREIESFELD2. GEGENKONTO itself is set further down and ignores this
                        // value.
                        buchung.AltGegenkonto = Zeile[index].Replace("\"", "");
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }

                    // Monat
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("periode", out index))
                    {
                        string Laenge = Zeile[index].Replace("\"", string.Empty);

                        // WjMonat is set only when the unquoted field, with "EB" read as 1, parses
                        // as an integer. Otherwise it keeps its previous value.
                        if (Int32.TryParse(Laenge.Replace("EB", "1"), out int result))
                        {
                            buchung.WjMonat = Convert.ToInt32(Zeile[index].Replace("\"", string.Empty).Replace("EB", "1"));
                        }

                        // The booking date comes from faktoren.BuchungsMonat for WjMonat, so "EB"
                        // is booked as month 1. Calendar month and year are then parsed back from
                        // that short date string.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    // Belegdatum YYYYMMDD
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("bel_datum", out index))
                    {
                        string strTag = String.Empty;
                        string strMonat = String.Empty;
                        string strJahr = String.Empty;

                        // A 7-character value is read as a one-digit month: "2019315" gives year
                        // "2019", month "3", day "15", and BELEGDATUM "15.3.2019".
                        string strDatum = Zeile[index].Replace("\"", "");

                        if (strDatum.Count() == 8)
                        {
                            strJahr = strDatum.Substring(0, 4);
                            strMonat = strDatum.Substring(4, 2);
                            strTag = strDatum.Substring(6, 2);
                        }
                        else if (strDatum.Count() == 7)
                        {
                            strJahr = strDatum.Substring(0, 4);
                            strMonat = strDatum.Substring(4, 1);
                            strTag = strDatum.Substring(5, 2);
                        }
                        else
                        {
                            // For any other length, the parts stay empty and BELEGDATUM becomes
                            // "..". Convert.ToDateTime then throws, and the row goes to the error
                            // dialog in the catch below.
                            MessageBox.Show("ungültiges Belegdatum in Zeile " + zeile.ToString(),"Buchungsaetze_GDPdU.csv");
                        }

                        buchung.BELEGDATUM = strTag + "." + strMonat + "." + strJahr;
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM),
                            faktoren);
                    }

                    // Belegnummer
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("belnr", out index))
                    {
                        buchung.BELEGNR = Zeile[index].Replace("\"", "");
                    }

                    // Buchungstext
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("bel_text1", out index))
                    {
                        // Quotes and semicolons are removed from the text.
                        buchung.BUCHUNGSTEXT = Zeile[index].Replace(@"""", "").Replace(";", "");
                    }

                    // Betrag Soll
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag_soll", out index))
                    {
                        // Soll and Haben are kept separately. Only betrag_saldo sets BETRAG, and
                        // BETRAG decides below whether the row is kept.
                        buchung.BetragSoll = Convert.ToDouble(Zeile[index].Replace("\"", ""), enInfo);
                    }

                    // Betrag Haben
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag_hab", out index))
                    {
                        buchung.BetragHaben = Convert.ToDouble(Zeile[index].Replace("\"", ""), enInfo);
                    }

                    // Betrag_Saldo 
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag_saldo", out index))
                    {
                        buchung.BETRAG = Convert.ToDouble(Zeile[index].Replace("\"", ""), enInfo);
                    }

                    // Rows with a zero balance are dropped even if the Soll or Haben amounts are
                    // not zero.
                    if (buchung.BETRAG == 0.00d)
                    {
                        continue;
                    }
                    // GegenKonto_Text
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ggkto_bez", out index))
                    {
                        strGGKTO_Bezeichung = Zeile[index].Replace("\"", "");
                    }

                    // If the counter-account description contains "saldenvorträge" in any letter
                    // case, the row is a Saldenvortrag booking: type 1, 2 or 3 picks
                    // Neu_Skr_Sv_Sach, _Deb or _Kred. Any other type leaves GEGENKONTO unset.
                    if (strGGKTO_Bezeichung.ToLower().Contains("saldenvorträge"))
                    {
                        if (strKtoArt0 == "1")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }

                        if (strKtoArt0 == "2")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (strKtoArt0 == "3")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        // Saldenvortrag rows get BUCHUNGSSL "7" and copy BETRAG into
                        // BetragSaldovortrag. All other rows get the fixed Verrechnungskonto and
                        // BUCHUNGSSL "4".
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }
                    // Only rows that reach this point are imported. Every skip above uses continue
                    // before it.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception _e)
                {
                    // OK skips the failed row. Any other answer ends the import, leaving the
                    // bookings already added in ListeBuchung.
                    if (buchung.ErrorResult(_e, zeile).ToString() == DialogResult.OK.ToString())
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            // Reached only when every row has been processed without the user choosing to stop.
            ListeImportDaten.Clear();
        }
    }
}
