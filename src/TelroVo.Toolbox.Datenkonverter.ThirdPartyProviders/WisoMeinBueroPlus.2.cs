/*
 * Reads a folder of semicolon-separated CSV exports that an index.xml describes, and turns them
 * into the converter's client record, Sachkonten and Unterkonten, debtor and creditor accounts,
 * and postings. CanConvert and SetControls decide from file names or from a provider name whether
 * this provider applies, and the many constant properties tell the caller which import areas and
 * options it offers. MandantenstammAusWirtschaftsjahr builds one client record from
 * gobdmandant.csv, the validity dates in index.xml and the account descriptions in
 * gobdkontenplan.csv. DatenEinlesen picks the account-plan and posting files and lets
 * DatenfelderErmitteln map column names to positions; only after that does it run Konten and
 * Buchungen, which read those maps and append to lists on the shared ThirdPartyProvidersImport
 * object, while rejected rows go to static hint lists on that type.
 */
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
    /// Implements IThirdPartyProvider. The only state an instance keeps is the encoding and three
    /// settable flags; everything else is either fixed or passed in on each call.
    /// </summary>
    class WisoMeinBueroPlus : TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.IThirdPartyProvider
    {
        // encoding
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #region Properties

        #region Aufbereitung aktiv
        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }

        /// <summary>
        /// Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung are the only flags
        /// here that can be set from outside; each one just stores and returns its value.
        /// </summary>
        bool _Automatically;
        public bool Automatically
        {
            get { return _Automatically; }
            set { _Automatically = value; }
        }

        bool _cbx_Aufbereitung_Enabled;
        public bool cbx_Aufbereitung_Enabled
        {
            get { return _cbx_Aufbereitung_Enabled; }
            set { _cbx_Aufbereitung_Enabled = value; }
        }

        bool _Buchungskreisverwaltung;
        public bool Buchungskreisverwaltung
        {
            get { return _Buchungskreisverwaltung; }
            set { _Buchungskreisverwaltung = value; }
        }

        /// <summary>
        /// Controlling_Verwaltung and Steuerschluessel_Verwaltung always report false and have no
        /// setter, so a caller cannot switch them on through this class.
        /// </summary>
        public bool Controlling_Verwaltung
        { get { return false; } }

        public bool Steuerschluessel_Verwaltung
        { get { return false; } }
        #endregion

        #region Importstruktur
        /// <summary>
        /// Each import area has an _Enabled and a _Checked constant. Buchungen, Debitoren,
        /// Finanzbuchhaltung, Kreditoren and Sachkonten are both enabled and checked.
        /// Anlagenbuchhaltung, OpListen and SaldenListen are neither.
        /// </summary>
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

        /// <summary>
        /// Mandant is the one area reported as checked but not enabled.
        /// </summary>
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
        #endregion

        #region Datensicherung
        /// <summary>
        /// Always false, with no setter.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }
        #endregion

        #region Freie Felder
        public bool FreieFelder
        {
            // wird benötigt um die Freien Felder abzufragen, das Tab einzublenden und die Freien Felder auszublenden, da diese hier nicht möglich ist
            get { return false; }
        }
        #endregion

        #region Kontenrahmen
        /// <summary>
        /// Always true, with no setter.
        /// </summary>
        public bool skipKonten_Standard
        {
            get { return true; }
        }
        #endregion

        #region Präfix Freischalten
        public bool Praefix_Freischalten
        {
            // wird benötigt um "immer zugewiesene Kontenrahmen anpassen" in Provider zu komplettieren
            // da bei Wiso keine fortlaufende nummerierung vorhanden ist, als auch eine erste Sprechnung mit WZ nicht möglich bzw. WZ nicht vorhanden ist
            // ist diese für immer ausgeschaltet
            get { return false; }
        }

        /// <summary>
        /// All prefix checkbox states are false and both prefix values below are 0, which matches
        /// Praefix_Freischalten being permanently off.
        /// </summary>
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

        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }
        #endregion

        /// <summary>
        /// The class does not override ToString, so this returns the namespace-qualified type name.
        /// Code here applies Split('.').Last() to get the bare class name for Provider and for
        /// Error_AnzahlJahre_Result.
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }
        #endregion

        #region Methoden
        #region Ermitteln: Anbieter Zuordnung
        /// <summary>
        /// Returns true only when the file names include at least one containing
        /// "gobdbuchungssaetze" and at least one containing "gobdkontenplan". Names are lowercased
        /// and directories ignored. Order does not matter, and an empty input gives false. For
        /// example, GoBDBuchungssaetze.csv together with gobdkontenplan.csv yields true, while
        /// either file alone yields false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Dateiname1 = "gobdbuchungssaetze";
            string Dateiname2 = "gobdkontenplan";
            bool _gobdbuchungssaetze = false;
            bool _gobdkontenplan = false;

            foreach (string _FremdanbieterInfos in FremdanbieterInfos)
            {
                // An entry that is not a valid path makes the FileInfo constructor throw, and
                // nothing here catches it.
                System.IO.FileInfo file = new FileInfo(_FremdanbieterInfos);
                if (file.Name.ToLower().Contains(Dateiname1))
                {
                    _gobdbuchungssaetze = true;
                }

                if (file.Name.ToLower().Contains(Dateiname2))
                {
                    _gobdkontenplan = true;
                }
            }

            return (_gobdbuchungssaetze && _gobdkontenplan);
        }
        #endregion

        /// <summary>
        /// Builds a new two-entry list of provider display names on every call, so a caller can
        /// change the result without affecting later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> EmbeddedProvider = new List<string>
            {
                "Wiso Mein Büro-Plus"
                ,"Orgamax"
            };

            return EmbeddedProvider;
        }

        /// <summary>
        /// Returns true only when ProviderName equals one of the EmbeddedProvider entries exactly,
        /// including case and spacing. Null or any other text gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Check = false;
            EmbeddedProvider();
            foreach (string _Provider in EmbeddedProvider())
            {
                if (_Provider == ProviderName)
                {
                    Check = true;
                    break;
                }
            }

            return Check;
        }

        #region Mandantenstamm ermitteln & speichern
        /// <summary>
        /// Fills one Mandantenstamm and returns it as the only element of the list on every return
        /// path. Every file search covers PathZeitraum and all its subfolders. PathZeitraum must
        /// exist, because the searches at the count check and at the dtb_mandant2.csv lookup sit
        /// outside any try and would throw to the caller.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();

            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();
            FileInfo f;

            string fileName;
            List<string> fileInList = new List<string>();

            Mandantenstamm mandantenstamm = new Mandantenstamm();
            #region Check ob Provider, sonst beenden
            // Only the exact string "manuell" runs FremdanbieterCheckManuell, which is given the
            // record. Any other ErkennungArt, null included, marks the provider as found by
            // setting Result directly.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // Provider not confirmed. If ErrorResult answers "OK", the record goes back with an
            // empty Mandantennummer. Any other answer falls through to the dtb_mandant2.csv lookup
            // and returns the record unfilled.
            if (!mandantenstamm.Result) // provider gefunden?
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(mandantenstamm);
                    return ListeMandantenstamm;
                }
            }
            else
            {
                #region Bilanzen ermitteln, wenn mind. 2 Jahre vorhanden zurück
                List<string> count = new List<string>();
                // The pattern is already lower case, so ToLower changes nothing. Two or more
                // matching files below PathZeitraum count as several years of data. The count goes
                // to Error_AnzahlJahre_Result, and the record is returned with Result false and an
                // empty Mandantennummer, skipping every later step including the dtb_mandant2.csv
                // lookup.
                count = Directory.EnumerateFiles(PathZeitraum, "*gobdmandant.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (count.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(count.Count, NameDerKlasse.Split('.').Last()).ToString();
                    count.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    ListeMandantenstamm.Add(mandantenstamm);
                    return ListeMandantenstamm;
                }
                #endregion

                #region Mandantenstamm
                try
                {
                    // abgeänderte Herangehensweise, da die Ersetzung von i.Man nicht konsistent ist
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "*gobdmandant.csv", SearchOption.AllDirectories))
                    {
                        // After the count check, at most one file can match in this loop.
                        f = new FileInfo(file);
                        var filename = f.Name.ToLower();
                        fileName = f.FullName;

                        try
                        {
                            // Reads the whole file with the class encoding. A read error or a
                            // short row lands in the inner catch, which shows the message and goes
                            // on; fields set before the failure are kept.
                            fileInList = File.ReadAllLines(fileName, encoding).ToList();

                            // Row 0 is the header. Every later row overwrites the same fields, so
                            // with several data rows the last one wins, and a file with only a
                            // header leaves the record unchanged.
                            for (int i = 1; i < fileInList.Count; i++)
                            {
                                // Fields are split on ';' and only have their double quotes
                                // removed, so values must not contain semicolons. Columns 0 to 9,
                                // 11 and 12 are used and column 10 is skipped. A row with fewer
                                // than 13 fields throws at the first missing index.
                                String[] fileInArray = fileInList[i].Split(';');
                                mandantenstamm.Name1 = fileInArray[0].Replace("\"", "");
                                mandantenstamm.Name2 = fileInArray[1].Replace("\"", "");
                                mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                                mandantenstamm.Gegenstand = fileInArray[2].Replace("\"", "");
                                mandantenstamm.Strasse = fileInArray[3].Replace("\"", "");
                                mandantenstamm.EuLand = fileInArray[4].Replace("\"", "");
                                mandantenstamm.Plz = fileInArray[5].Replace("\"", "");
                                mandantenstamm.Ort = fileInArray[6].Replace("\"", "");
                                mandantenstamm.Telefon1 = fileInArray[7].Replace("\"", "");
                                mandantenstamm.Fax = fileInArray[8].Replace("\"", "");
                                mandantenstamm.Email = fileInArray[9].Replace("\"", "");
                                mandantenstamm.UstID = fileInArray[11].Replace("\"", "");
                                mandantenstamm.SteuerNummer = fileInArray[12].Replace("\"", "");
                                // Set here to the folder of the CSV, then overwritten by the
                                // index.xml loop below whenever an index.xml is found.
                                mandantenstamm.PathOriginalFibu = f.DirectoryName;
                                // Provider stores the bare class name, taken from NameDerKlasse.
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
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
                #endregion

                #region Wirtschaftsjahr
                try
                {
                    // The business-year fields are set afresh for every index.xml below
                    // PathZeitraum, so with several files the last one enumerated wins. An
                    // exception not caught inside, such as a failed doc2.Load or no date range at
                    // all, ends this loop with one message.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        List<string> FileURLs = new List<string>();

                        f = new System.IO.FileInfo(file);
                        mandantenstamm.PathOriginalFibu = f.DirectoryName;

                        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                        try
                        {
                            // First pass: collects the text of every URL element anywhere in the
                            // document. A parse error is swallowed here, but the second Load of
                            // the same file into doc2 throws it again into the outer catch.
                            doc.Load(f.FullName);
                            System.Xml.XmlNodeList tableElements = doc.DocumentElement.GetElementsByTagName("URL");

                            for (int i = 0; i <= tableElements.Count - 1; i++)
                            {
                                FileURLs.Add(tableElements[i].InnerXml);
                            }

                            // Sorted with the default string comparer. This order decides which
                            // table's dates are used, because only the first range found is kept.
                            // For example, URLs b.csv and a.csv are searched with a.csv first.
                            FileURLs = FileURLs.OrderBy(q => q).ToList(); // sort list
                        }
                        catch (Exception)
                        {
                        }



                        Zeitraum max;
                        List<Zeitraum> datum;
                        datum = new List<Zeitraum>();
                        XmlDocument doc2 = new XmlDocument();
                        doc2.Load(f.FullName);
                        // The leading // searches the whole document, so this finds Table elements
                        // at any depth under any Media element.
                        XmlNodeList list = doc2.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            // Every Table is checked for each URL in sorted order. A Table with no
                            // URL child throws a NullReferenceException at the comparison, and the
                            // catch after the loops ends the whole search; ranges found before
                            // that are kept.
                            foreach (var item in FileURLs)
                            {
                                foreach (XmlNode xn in list)
                                {
                                    if ((xn.SelectSingleNode("URL").InnerText ?? "") == (item ?? ""))
                                    {
                                        XmlNode ValidityNodes = xn.SelectSingleNode("Validity");
                                        try
                                        {
                                            // A matching Table with no Validity throws on
                                            // ChildNodes, and the catch moves on to the next
                                            // Table. Children lacking From or To are passed over.
                                            // The first child that has both is stored and the
                                            // break ends the child loop, so each matching Table
                                            // adds at most one range.
                                            foreach (XmlNode valnodes in ValidityNodes.ChildNodes)
                                            {
                                                max = new Zeitraum();
                                                max.Datei = item;
                                                try
                                                {
                                                    max.Anfang = valnodes.SelectSingleNode("From").InnerText;
                                                    max.Ende = valnodes.SelectSingleNode("To").InnerText;

                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }
                                                datum.Add(max);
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
                        catch (Exception)
                        {
                        }

                        List<String> elemente = new List<String>(); ;
                        // Only the first range in datum is used, which is the one from the
                        // earliest sorted URL. If datum is empty, elemente[0] below throws
                        // ArgumentOutOfRangeException into the outer catch and the business-year
                        // fields stay unset.
                        foreach (Zeitraum dt in datum)
                        {
                            elemente.Add(dt.Anfang + ";" + dt.Ende);
                            break;
                        }

                        // Gives From at split[0] and To at split[1].
                        String[] split = elemente[0].Split(new Char[] { ';' });
                        // The formats are applied with de-DE, where '/' stands for that culture's
                        // date separator '.', so "dd/MM/yyyy" accepts for example "01.01.2023".
                        // Only From is tested; To is cut the same way without being checked.
                        string[] formats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };

                        DateTime da;

                        if (DateTime.TryParseExact(split[0], formats, new System.Globalization.CultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out da))
                        {
                            // Dotted layout: day, month and year are cut at positions 0, 3 and 6.
                            // For example, "01.07.2022" gives Tag "01", Monat "07" and Jahr
                            // "2022", and Jahr takes the start year. A To shorter than 10
                            // characters throws into the outer catch.
                            mandantenstamm.WjBeginn = split[0];
                            mandantenstamm.WjBeginnTag = split[0].Substring(0, 2);
                            mandantenstamm.WjBeginnMonat = split[0].Substring(3, 2);
                            mandantenstamm.WjBeginnJahr = split[0].Substring(6, 4);

                            mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                            mandantenstamm.WjEnde = split[1];
                            mandantenstamm.WjEndeTag = split[1].Substring(0, 2);
                            mandantenstamm.WjEndeMonat = split[1].Substring(3, 2);
                            mandantenstamm.WjEndeJahr = split[1].Substring(6, 4);
                        }
                        else
                        {
                            // Otherwise a compact yyyyMMdd layout is assumed. For example,
                            // "20220701" gives Jahr "2022" from positions 0 to 3, Monat "07" from
                            // 4 to 5 and Tag "01" from 6 to 7, and WjBeginn is rebuilt as
                            // "01.07.2022". A string shorter than eight characters throws into the
                            // outer catch.
                            mandantenstamm.WjBeginnTag = split[0].Substring(6, 2);
                            mandantenstamm.WjBeginnMonat = split[0].Substring(4, 2);
                            mandantenstamm.WjBeginnJahr = split[0].Substring(0, 4);

                            mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                            mandantenstamm.WjEndeTag = split[1].Substring(6, 2);
                            mandantenstamm.WjEndeMonat = split[1].Substring(4, 2);
                            mandantenstamm.WjEndeJahr = split[1].Substring(0, 4);

                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion
                
                #region SKR automatisch ermitteln
                try
                {
                    List<string> countKontenplan = new List<string>();
                    List<string> fileInListSkr = new List<string>();

                    // Only the first gobdkontenplan.csv found below PathZeitraum is read. Without
                    // one, the whole detection is skipped and SkrParameter is not called. Any
                    // exception in this region shows a message and also skips the remaining steps
                    // of the detection.
                    countKontenplan = Directory.EnumerateFiles(PathZeitraum, "gobdkontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (countKontenplan.Count > 0)
                    {
                        // wenn Beschreibung dann 3 sonst 4
                        int EineStelleNachOben = 3;
                        // Column 0 holds the account number for every search below.
                        int index = 0;

                        string skrBank = string.Empty;
                        string skrDeb = string.Empty;
                        string skrGeld = string.Empty;
                        string skrKasse = string.Empty;
                        string skrSachkonten = string.Empty;
                        string skrEdv = string.Empty;
                        string skrKred = string.Empty;

                        fileInListSkr = File.ReadAllLines(countKontenplan[0], encoding).ToList();

                        // Only the header row (i == 0) is inspected. If the header of column 3
                        // starts with "beschreibung", descriptions are read from column 3,
                        // otherwise from column 4. A header with fewer than four fields throws,
                        // and an empty file keeps the default of 3.
                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            if (i == 0)
                            {
                                if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(3).Replace("\"", string.Empty).ToLower().StartsWith("beschreibung")) // ergänzt wegen Bild in der Konvertierung per Datenanalyse
                                {
                                    EineStelleNachOben = 3;
                                }
                                else
                                {
                                    EineStelleNachOben = 4;
                                }

                            }
                        }

                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            // Each search takes the first row whose description starts with the
                            // given text and reads the account number from column 0; leading zeros
                            // are removed through Int64, e.g. "01200" becomes "1200". A
                            // non-numeric value throws and the catch reports it and stops
                            // detection.
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                skrBank = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrBank = Convert.ToString(Convert.ToInt64(skrBank));
                                break;
                            }
                        }

                        // Same scan, this time filling skrDeb. Every row, the header included,
                        // must have a field at the description index, otherwise ElementAt throws
                        // and ends the detection. A prefix that is never found leaves its value as
                        // an empty string.
                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                skrDeb = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrDeb = Convert.ToString(Convert.ToInt64(skrDeb));
                                break;
                            }
                        }

                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                skrGeld = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrGeld = Convert.ToString(Convert.ToInt64(skrGeld));
                                break;
                            }
                        }

                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                skrKasse = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrKasse = Convert.ToString(Convert.ToInt64(skrKasse));
                                break;
                            }
                        }

                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                skrEdv = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrEdv = Convert.ToString(Convert.ToInt64(skrEdv));
                                break;
                            }
                        }

                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            // The prefix "saldenvorträge, sachkonten" must match exactly after
                            // lowercasing, comma and space included.
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                skrSachkonten = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrSachkonten = Convert.ToString(Convert.ToInt64(skrSachkonten));
                                break;
                            }
                        }

                        for (int i = 0; i < fileInListSkr.Count; i++)
                        {
                            if (fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(EineStelleNachOben).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                skrKred = fileInListSkr[i].Split(new Char[] { ';' }).ElementAt(index).Replace("\"", string.Empty);
                                skrKred = Convert.ToString(Convert.ToInt64(skrKred));
                                break;
                            }
                        }

                        // The arguments are passed in the order bank, Deb, Geld, Kasse, Edv,
                        // Sachkonten, Kred, which is not the order of the searches above. Keep
                        // this order when adding or moving a value.
                        mandantenstamm.SkrParameter(mandantenstamm, skrBank, skrDeb, skrGeld, skrKasse, skrEdv, skrSachkonten, skrKred);

                        // When LaengeSachkonten is filled at this point, the person-account length
                        // is one more. For example, "4" gives "5". A non-numeric length throws
                        // into the catch below.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                        }
                    }

                    countKontenplan.Clear(); // kontrolle
                    fileInListSkr.Clear(); // kontrolle
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion
            }
            #endregion

            // Runs on every path that does not return early: after the full detection, and after a
            // failed manual check without an "OK" answer. All dtb_mandant2.csv files below
            // PathZeitraum are handed to MandantenstammGespeichert together with the record.
            List<string> count1;
            count1 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (count1.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, count1);
            }

            ListeMandantenstamm.Add(mandantenstamm);

            return ListeMandantenstamm;
        }
        #endregion

        /// <summary>
        /// Entry point for reading the data. Which files are read depends on the checkbox flags in
        /// faktoren. The account plan is read before the postings, and both only after
        /// DatenfelderErmitteln has rebuilt the column maps.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            System.IO.FileInfo f;

            string KontenplanDatei = string.Empty;
            string BuchungsDatei = string.Empty;

            #region Konten & Buchungssätze in Variabeln
            // Searches faktoren.Path_Import and all subfolders. A later match overwrites an
            // earlier one, so with several candidates the last file enumerated is used. Because of
            // the else if, a name containing both "kontenplan" and "buchungssaetze" counts only as
            // the account plan.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                f = new FileInfo(file);
                var filename = f.Name.ToLower();

                if (filename.Contains("kontenplan"))
                {
                    // The account plan is read when any of debtors, creditors or Sachkonten is
                    // selected, even though Konten keeps only Sachkonten and Unterkonten.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        KontenplanDatei = f.FullName;
                    }
                }
                else if (filename.Contains("buchungssaetze"))
                {
                    // Postings need Chk_Buchungen. Debtor and creditor accounts are also created
                    // from the postings in Buchungen.
                    if (faktoren.Chk_Buchungen)
                    {
                        BuchungsDatei = f.FullName;
                    }
                }
            }
            #endregion

            // Runs even when no file was selected, so both column maps are rebuilt on every call,
            // possibly empty.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(KontenplanDatei))
            {
                Konten(KontenplanDatei, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(BuchungsDatei))
            {
                Buchungen(BuchungsDatei, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Maps column names to zero-based positions for the posting file and the account-plan
        /// file, using the first index.xml found below Path_Import. Both maps are replaced with
        /// empty ones first, so nothing from an earlier call survives. With no index.xml they stay
        /// empty, and Konten and Buchungen then skip every row because there is no KONTO entry.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();

            string Import_Path = "index.xml";
            List<string> Import_Files_Path = new List<string>();
            Import_Files_Path = Directory.EnumerateFiles(faktoren.Path_Import, Import_Path.ToLower(), SearchOption.AllDirectories).ToList();

            if (Import_Files_Path.Count > 0)
            {
                // A DirectoryInfo built on the file path still reports that path in FullName, and
                // that is what File.Exists and Load use. Path.Combine with a single argument
                // returns it unchanged.
                System.IO.DirectoryInfo f = new System.IO.DirectoryInfo(Import_Files_Path.First());

                if (File.Exists(System.IO.Path.Combine(f.FullName)))
                {
                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        doc.Load(System.IO.Path.Combine(f.FullName));
                        // Same descendant search as in MandantenstammAusWirtschaftsjahr: every
                        // Table under any Media element.
                        XmlNodeList list = doc.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode ValidityNodes;

                        foreach (XmlNode xn in list)
                        {
                            // Tables are told apart only by whether their URL contains
                            // "buchungssaetze" or "kontenplan"; a Table whose URL contains neither
                            // is ignored. A Table without a URL child throws here, outside the
                            // inner try, and the outer catch ends the mapping with an error
                            // message.
                            if ((xn.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungssaetze"))
                            {
                                ValidityNodes = xn.SelectSingleNode("VariableLength");
                                try
                                {
                                    // index counts only children that have a Name. A child without
                                    // one throws in the inner try, is skipped with continue, and
                                    // does not advance index. For example, children [no Name, Name
                                    // A, Name B] give A → 0 and B → 1.
                                    int index = 0;
                                    foreach (XmlNode valnodes in ValidityNodes.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = (valnodes.SelectSingleNode("Name").InnerText);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // On a repeated name the first position is kept, but index
                                        // still advances, so later names keep their own positions.
                                        if (!(thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))) // falls stimmt sollte aber bei einem Provider bisher nicht der Fall sein
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A matching Table without VariableLength throws on
                                    // ChildNodes. The continue moves to the next Table and so also
                                    // skips the kontenplan check for this one.
                                    continue;
                                }
                            }

                            // Checked separately from the branch above, so a Table whose URL held
                            // both words would feed both maps.
                            if ((xn.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontenplan"))
                            {
                                ValidityNodes = xn.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index = 0;
                                    foreach (XmlNode valnodes in ValidityNodes.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = (valnodes.SelectSingleNode("Name").InnerText);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!(thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))) // falls stimmt sollte aber bei einem Provider bisher nicht der Fall sein
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Shown for a load or parse failure or for a Table lacking a URL. The
                        // method then returns normally, keeping whatever was mapped before the
                        // failure.
                        MessageBox.Show(e.Message + Environment.NewLine + Environment.NewLine
                                        + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine
                                        + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank."
                                        , "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                }
                else
                {
                    // Reached only if the file found a moment earlier no longer exists.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                Import_Files_Path.Clear();
            }
        }

        /// <summary>
        /// Turns each data row of the account-plan file into a Sachkonto, plus an Unterkonto for
        /// numbers containing a dot, using the KONTO and BESCHREIBUNG positions from
        /// Dict_Kontenplan. Accepted entries are appended to the shared lists, which are then
        /// sorted by number; rejected entries go to the static hint lists.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits the file on ";" using the class encoding. The first row is
            // treated as a header and skipped by Skip(1).
            List<string[]> collection = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int buchungsnummer = 0;

            foreach (var item in collection.Skip(1))
            {
                // buchungsnummer is the 1-based data-row number passed to ErrorResult.
                buchungsnummer++;
                Sachkonto stammSachkonten = new Sachkonto();
                Unterkonto stammUnterkonten = new Unterkonto();

                try
                {
                    // Every account gets the business-year start as its date and the new client
                    // number.
                    stammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int pos;

                    // Without a KONTO mapping every row is skipped, so an index.xml lacking that
                    // name yields no accounts at all.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO", out pos))
                    {
                        stammSachkonten.AltKonto = item[pos].Replace("\"", "");

                        double number;
                        // Numeric values are normalised through double, which drops leading zeros:
                        // "0042" becomes "42".
                        if (double.TryParse(stammSachkonten.AltKonto, out number))
                        {
                            stammSachkonten.AltKonto = number.ToString();
                        }

                        // Überarbeitung auf neue FIBU-Version - Global Konverter
                        stammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonten.AltKonto, faktoren.KrWechselAktiv);
                        double number2;
                        if (double.TryParse(stammSachkonten.KONTO, out number2))
                        {
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammSachkonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(stammSachkonten);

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

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("BESCHREIBUNG", out pos))
                    {
                        // KURZBEZ comes from the description column. The value "0" makes the code
                        // take the text from three columns to the left, for example column 2 when
                        // pos is 5; a pos below 3 would throw. An empty description drops the row,
                        // and without a BESCHREIBUNG mapping the row continues with no name.
                        stammSachkonten.KURZBEZ = item[pos].Replace("\"", "");

                        if (stammSachkonten.KURZBEZ == "0")
                        {
                            stammSachkonten.KURZBEZ = item[pos - 3].Replace("\"", "");
                        }

                        if (stammSachkonten.KURZBEZ == "")
                        {
                            continue;
                        }

                        stammSachkonten.BEZEICHNUNG = stammSachkonten.KURZBEZ;
                    }

                    // A dot separates main account and Unterkonto. For example, "1200.01" gives
                    // KONTO "1200" and Unterkonto "01"; any third part is ignored.
                    string[] KontoSach = stammSachkonten.KONTO.Split('.');

                    if (KontoSach.Length > 1) // sind UK - TORDEREL Unterkonten hinzufügen
                    {
                        stammSachkonten.KONTO = KontoSach[0];

                        // The client number must be numeric, otherwise Convert.ToInt64 throws into
                        // the row handler. The Unterkonto takes the description, and the
                        // Sachkonto's names are then blanked.
                        stammUnterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu)
                                                                        , faktoren.Wj_Beginn                                                                       
                                                                        , KontoSach[1]
                                                                        , stammSachkonten.BEZEICHNUNG
                                                                        , KontoSach[0]);

                        stammSachkonten.KURZBEZ = "";
                        stammSachkonten.BEZEICHNUNG = "";
                    }

                    double keyCheck;
                    // The remaining number must parse, and Sachkonto_Nummern_Erweitern then
                    // adjusts it. A non-numeric number is rejected into
                    // Liste_Hinweis_Konten_Sachkonten unless KrWechselAktiv is set, and the row is
                    // dropped in either case.
                    if (double.TryParse(stammSachkonten.KONTO, out keyCheck))
                    {
                        stammSachkonten.Sachkonto_Nummern_Erweitern(stammSachkonten, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammSachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonten);
                        }

                        continue;
                    }

                    // Only numbers up to Neu_Skr_Bis_Sachkonten are kept, with type "S". Higher
                    // numbers are dropped without a hint entry, and so is their Unterkonto. The
                    // Unterkonto is added only when its SATZARTUKTO is "UK".
                    if (Convert.ToInt64(stammSachkonten.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        stammSachkonten.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonten);

                        if (stammUnterkonten.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonten);
                        }
                    }
                }
                catch (Exception z)
                {
                    // ErrorResult receives the row number. "OK" skips the row, anything else
                    // stops the import before sorting.
                    if (stammSachkonten.ErrorResult(z, buchungsnummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            collection.Clear();

            // Sorts the whole shared list by numeric KONTO, including anything it held before this
            // call. OrderBy is stable, so equal numbers keep their insertion order. A non-numeric
            // KONTO would throw out of the method here.
            IOrderedEnumerable<Sachkonto> sortStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = sortStammSachkonten.ToList();

            IOrderedEnumerable<Unterkonto> sortStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
            thirdPartyProvidersImport.ListeStammUnterkonten = sortStammUnterkonten.ToList();
        }

        /// <summary>
        /// Turns each posting row into a Buchung and collects debtor and creditor accounts from the
        /// person-account columns. Column positions come from Dict_Buchungen, except the person
        /// account (column 14) and its name (column 12), which are fixed. After the loop, both
        /// person lists are sorted by number and reduced to one entry per number.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> datamatrix = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int buchungsnummer = 0;

            // buchungsnummer counts the data rows for ErrorResult.
            foreach (var item in datamatrix.Skip(1))
            {
                buchungsnummer++;
                Buchung stammBuchung = new Buchung();
                Unterkonto stammUnterkonten = new Unterkonto();
                Personenkonto stammPerson = new Personenkonto();

                // Both sums start at 0, so a missing NETTOSUMME or BRUTTOSUMME mapping counts as
                // zero.
                double nettosumme = 0;
                double bruttosumme = 0;

                try
                {
                    stammBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int pos;

                    // As in Konten, a missing KONTO mapping skips every row.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out pos))
                    {
                        stammBuchung.AltKonto = item[pos].Replace("\"", "");

                        double number1;
                        if (double.TryParse(stammBuchung.AltKonto, out number1))
                        {
                            stammBuchung.AltKonto = number1.ToString();
                        }

                        // Read from the fixed column 14, whatever index.xml says. A row with fewer
                        // than 15 fields throws into the row handler.
                        stammPerson.AltKonto = item[14].Replace("\"", "");

                        if (double.TryParse(stammPerson.AltKonto, out number1))
                        {
                            stammPerson.AltKonto = number1.ToString();
                        }

                        if (!String.IsNullOrEmpty(stammPerson.AltKonto))
                        {
                            // Only a non-empty person account greater than 0 creates a person
                            // record. A non-numeric one such as "K100" throws a FormatException
                            // into the row handler.
                            if (Convert.ToInt64(stammPerson.AltKonto) > 0)
                            {
                                stammPerson.MANDANT = faktoren.Mandant_Nummer_Neu;
                                stammPerson.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                                // The name comes from the fixed column 12; an empty name becomes
                                // "automatische Anlage".
                                stammPerson.KURZBEZ = item[12].Replace("\"", "");
                                if (String.IsNullOrEmpty(stammPerson.KURZBEZ))
                                {
                                    stammPerson.KURZBEZ = "automatische Anlage";
                                }

                                stammPerson.BEZEICHNUNG = stammPerson.KURZBEZ;

                                // Neue FIBU Version - Global Konverter
                                stammPerson.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammPerson.AltKonto, faktoren.KrWechselAktiv);
                                // A multiplier above 1 scales the converted number. For example,
                                // 10001 with multiplier 10 becomes 100010.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    stammPerson.KONTO = Convert.ToString(Convert.ToInt64(stammPerson.KONTO) * Convert.ToInt64(faktoren.Multiplikator_Personenkonten));
                                }

                                // The number must lie between Neu_Skr_Von_Debitoren and
                                // Neu_Skr_Bis_Kreditoren inclusive. Outside that range,
                                // Error_Multiplizieren_Vor_Deb_Kred is asked. On OK the person is
                                // listed in Liste_Hinweis_Konten_Personenkonten and the whole
                                // posting row is dropped; any other answer ends the method before
                                // the sorting and deduplication below.
                                if (Convert.ToInt64(stammPerson.KONTO) < Convert.ToInt64(faktoren.Neu_Skr_Von_Debitoren) || Convert.ToInt64(stammPerson.KONTO) > Convert.ToInt64(faktoren.Neu_Skr_Bis_Kreditoren))
                                {
                                    if (stammPerson.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammPerson);
                                        continue;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }

                                // A number above Neu_Skr_Bis_Sachkonten and below
                                // Neu_Skr_Von_Kreditoren is a debtor; otherwise a number above
                                // Neu_Skr_Bis_Debitoren is a creditor. For example, with limits
                                // 9999, 69999 and 70000, 10001 is a debtor and 70001 a creditor. A
                                // number that passes neither test is not stored, but the posting
                                // continues. The same person is added once per posting.
                                if (Convert.ToInt64(stammPerson.KONTO) < Convert.ToInt64(faktoren.Neu_Skr_Von_Kreditoren) && Convert.ToInt64(stammPerson.KONTO) > Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                                {
                                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stammPerson);
                                }
                                else if (Convert.ToInt64(stammPerson.KONTO) > Convert.ToInt64(faktoren.Neu_Skr_Bis_Debitoren))
                                {
                                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stammPerson);
                                }
                            }
                        }

                        // Compared after normalisation, so "010000" also matches. For example,
                        // KONTO 10000 with person account 12345 makes AltKonto "12345".
                        if (stammBuchung.AltKonto == "10000" && !String.IsNullOrEmpty(stammPerson.AltKonto) && Convert.ToInt64(stammPerson.AltKonto) > 0) // Erweiterung Saldovortragskonto 10.000 = wert aus History übernehmen
                        {
                            stammBuchung.AltKonto = stammPerson.AltKonto;
                        }

                        // neue FIBU-Konvertierung - Global
                        bool skip = false;
                        // SkipKonto_Check decides whether the old number is left out; numeric
                        // values are passed in whole-number form. A skipped account drops the
                        // posting without a hint entry.
                        if(double.TryParse(stammBuchung.AltKonto, out number1))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stammBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(stammBuchung.AltKonto);                            
                        }
                                                
                        if (!skip)
                        {
                            // Ermitteln_Konto is also given stammUnterkonten. If Abgelehnt is set
                            // afterwards, the posting goes to Liste_Hinweis_Konten_Buchungen and
                            // is dropped.
                            stammBuchung.KONTO = stammBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stammUnterkonten).ToString();

                            if (stammBuchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stammBuchung);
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

                    // Without a GEGENKONTO mapping the posting continues with GEGENKONTO unset,
                    // and that value is still read by the BUCHUNGSSL test below.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GEGENKONTO", out pos))
                    {
                        stammBuchung.AltGegenkonto = item[pos].Replace("\"", "");

                        double number1;
                        if (double.TryParse(stammBuchung.AltGegenkonto, out number1))
                        {
                            stammBuchung.AltGegenkonto = number1.ToString();
                        }

                        // Same substitution as for KONTO: a contra account of 10000 takes the
                        // person account number when one is present. A non-numeric person
                        // account has already thrown into the row handler above.
                        if (stammBuchung.AltGegenkonto == "10000" && !String.IsNullOrEmpty(stammPerson.AltKonto) && Convert.ToInt64(stammPerson.AltKonto) > 0) // Erweiterung Saldovortragskonto 10.000 = wert aus History übernehmen
                        {
                            stammBuchung.AltGegenkonto = stammPerson.AltKonto;
                        }

                        // neue FIBU-Konvertierung - Global
                        bool skip = false;
                        if (double.TryParse(stammBuchung.AltGegenkonto, out number1))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stammBuchung.AltGegenkonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(stammBuchung.AltGegenkonto);                           
                        }

                        if (!skip)
                        {
                            stammBuchung.GEGENKONTO = stammBuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, stammUnterkonten).ToString();

                            if (stammBuchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stammBuchung);
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NETTOSUMME", out pos))
                    {
                        nettosumme = Convert.ToDouble(item[pos].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BRUTTOSUMME", out pos))
                    {
                        bruttosumme = Convert.ToDouble(item[pos].Replace("\"", ""));
                    }

                    // The net amount is used when it is non-zero, otherwise the gross amount. For
                    // example, net 0 and gross 119 give 119. If both are zero, the posting is
                    // dropped.
                    if (nettosumme > 0 || nettosumme < 0)
                    {
                        stammBuchung.BETRAG = nettosumme;
                    }
                    else
                    {
                        stammBuchung.BETRAG = bruttosumme;
                    }

                    if (stammBuchung.BETRAG == 0)
                    {
                        continue;
                    }

                    // Keys are matched exactly and case-sensitively against the Name entries of
                    // index.xml, so "REFEREZNR" maps only when written exactly that way there.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("REFEREZNR", out pos))
                    {
                        stammBuchung.BELEGNR = item[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("RECHNUNGSNR", out pos))
                    {
                        stammBuchung.BELEGNR2 = item[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHUNGSDATUM", out pos))
                    {
                        // Convert.ToDateTime uses the current culture and throws on an unreadable
                        // date, ending the row in the handler. The same text is stored as
                        // BELEGDATUM and BUCHUNGSDATUMTAG.
                        stammBuchung.BELEGDATUM = item[pos].Replace("\"", "");
                        stammBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(stammBuchung.BELEGDATUM), faktoren);
                        stammBuchung.BUCHUNGSDATUMTAG = item[pos].Replace("\"", "");
                        // All three values come from the booking date. For example, "15.03.2023"
                        // under a German culture gives WjMonat 3, KaldenderJahrJahr "2023" and
                        // KaldenderJahrMonat "3" without a leading zero.
                        stammBuchung.WjMonat = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Month;
                        stammBuchung.KaldenderJahrJahr = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stammBuchung.KaldenderJahrMonat = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHUNGSTEXT", out pos))
                    {
                        // Double quotes are removed and semicolons become '-'. For example, "A;B"
                        // becomes "A-B".
                        stammBuchung.BUCHUNGSTEXT = item[pos].Replace("\"", "").Replace(";", "-");
                    }

                    // If either side equals one of the three Neu_Skr_Sv_ accounts, the posting
                    // gets BUCHUNGSSL "7" and its amount is copied to BetragSaldovortrag;
                    // otherwise it gets "4". KONTO and GEGENKONTO must be numeric here, or the row
                    // handler takes over.
                    if (Convert.ToInt64(stammBuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(stammBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        stammBuchung.BUCHUNGSSL = "7";
                        stammBuchung.BetragSaldovortrag = stammBuchung.BETRAG;
                    }
                    else if (Convert.ToInt64(stammBuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(stammBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        stammBuchung.BUCHUNGSSL = "7";
                        stammBuchung.BetragSaldovortrag = stammBuchung.BETRAG;
                    }
                    else if (Convert.ToInt64(stammBuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(stammBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        stammBuchung.BUCHUNGSSL = "7";
                        stammBuchung.BetragSaldovortrag = stammBuchung.BETRAG;
                    }
                    else
                    {
                        stammBuchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(stammBuchung);
                }
                catch (Exception q)
                {
                    // As in Konten, "OK" skips the row and anything else returns, leaving the
                    // person lists unsorted and with duplicates.
                    if (stammBuchung.ErrorResult(q, buchungsnummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            datamatrix.Clear();

            // Sorting comes first. The GroupBy below keeps the first entry per KONTO in order of
            // first appearance, so the lists stay sorted and the earliest posting's name wins. For
            // example, 10001 "A" followed by 10001 "B" keeps "A".
            IOrderedEnumerable<Personenkonto> sortStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            thirdPartyProvidersImport.ListeStammDebitoren = sortStammDebitoren.ToList();

            IOrderedEnumerable<Personenkonto> sortStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
            thirdPartyProvidersImport.ListeStammKreditoren = sortStammKreditoren.ToList();

            // Personenkonten zu entfernen, die mehrmals in der Liste gespeichert sind
            IEnumerable<Personenkonto> distinctDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.GroupBy(x => x.KONTO).Select(y => y.First());
            // Grouping uses the KONTO string, so the same number written in two different ways
            // would stay as two entries.
            thirdPartyProvidersImport.ListeStammDebitoren = distinctDebitoren.ToList();

            IEnumerable<Personenkonto> distinctKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.GroupBy(x => x.KONTO).Select(y => y.First());
            thirdPartyProvidersImport.ListeStammKreditoren = distinctKreditoren.ToList();
        }
        #endregion
    }
}
