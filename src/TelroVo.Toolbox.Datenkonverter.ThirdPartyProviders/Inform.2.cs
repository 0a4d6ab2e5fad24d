/*
 * Converts one bookkeeping export folder into the converter's client record, account master data,
 * postings and balances. MandantenstammAusWirtschaftsjahr runs on its own and first: it reads
 * company data from firma.txt, takes the fiscal year from a validity period in index.xml, and
 * checks account number lengths in kontenplan.txt, always returning one Mandantenstamm.
 * DatenEinlesen then locates the text files and records every account number from
 * monatsverkehrszahlen.txt in Dict_Konten_Einzeln. Next, Datenfelder_Ermitteln maps column names
 * to positions from index.xml, and only then are Konten, one of the two posting readers, and
 * Saldenliste called, in that order. Every reader appends to the lists of the
 * ThirdPartyProvidersImport it is given, and all files are decoded with the shared encoding.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using System.Text;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most members below are fixed values exposed through IThirdPartyProvider. Of them, the
    /// parsing methods in this class read only encoding and NameDerKlasse, so changing any other
    /// constant changes what the interface reports, not how the files are parsed here.
    /// </summary>
    class Inform : IThirdPartyProvider
    {
        /// <summary>
        /// Windows code page 1252 is used for every read in this class, both File.ReadAllLines and
        /// the Faktoren.PrepareData calls. Assigning another Encoding before an import changes how
        /// all text files are decoded, including the umlaut in the description prefix searched in
        /// kontenplan.txt.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Switches for the import steps. Postings, debtors, creditors, general ledger, ledger
        /// accounts and balance lists are enabled and checked. The client step is checked but not
        /// enabled. Asset accounting and open-item lists are both disabled and unchecked.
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
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// All prefix options are disabled and unchecked, and both prefix values are 0, so these
        /// settings never ask for debtor or creditor numbers from this export to be prefixed or
        /// replaced.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Object.ToString is not overridden in this class, so it returns the full type name
        /// including the namespace. Callers below keep only the part after the last dot, which is
        /// the bare class name, and store it as the Provider of the client record.
        /// </summary>
        public String NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// Set of account numbers found in monatsverkehrszahlen.txt, with leading zeros removed.
        /// DatenEinlesen clears and fills it and Konten reads it: only accounts listed here become
        /// master records, unless it is empty. The int value is always 0; only the keys matter.
        /// </summary>
        private Dictionary<string, int> Dict_Konten_Einzeln = new Dictionary<string, int>();

        /// <summary>
        /// Answers true only when all four named files occur among the entries. Only the file-name
        /// part of each entry is compared, after lowercasing, so the directory, letter case and any
        /// extra files play no part. monatsverkehrszahlen.txt is not required here, although
        /// DatenEinlesen reports an error when it is absent.
        /// </summary>
        public bool CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            string sFirma_txt = "firma.txt";
            string sKontoblattbuchungen_txt = "kontoblattbuchungen.txt";
            string sKontenplan_txt = "kontenplan.txt";
            string sIndex_xml = "index.xml";

            bool bFirma_txt = false;
            bool bKontoblattbuchungen_txt = false;
            bool bKontenplan_txt = false;
            bool bindex_xml = false;

            foreach (string sDateisystemEintrag in FremdanbieterInfos)
            {
                FileInfo oDateiInformationen = new FileInfo(sDateisystemEintrag);
                if (oDateiInformationen.Name.ToLower().Equals(sFirma_txt)) bFirma_txt = true;
                if (oDateiInformationen.Name.ToLower().Equals(sKontoblattbuchungen_txt)) bKontoblattbuchungen_txt = true;
                if (oDateiInformationen.Name.ToLower().Equals(sKontenplan_txt)) bKontenplan_txt = true;
                if (oDateiInformationen.Name.ToLower().Equals(sIndex_xml)) bindex_xml = true;
            }

            return bFirma_txt && bKontoblattbuchungen_txt && bKontenplan_txt && bindex_xml;
        }

        /// <summary>
        /// The single provider name this class accepts; SetControls compares the requested name
        /// against this list.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            return new List<String> { "IN-Form" };
        }

        /// <summary>
        /// Returns true only when ProviderName equals the list entry exactly. The string ==
        /// operator compares ordinally and case-sensitively, so a name differing only in case, or
        /// null, yields false.
        /// </summary>
        public Boolean SetControls(String ProviderName)
        {
            bool Providerprüfung = false;

            List<String> liste = EmbeddedProvider();

            foreach (string Angebunden in liste)
            {
                if (Angebunden == ProviderName)
                {
                    Providerprüfung = true;
                    break;
                }
            }
            return Providerprüfung;
        }

        /// <summary>
        /// Builds the client record for the chosen folder. It always returns a list holding exactly
        /// one Mandantenstamm, whose Result and Mandantennummer tell the caller whether detection
        /// failed. Steps run in this order: provider check, single index.xml check, firma.txt,
        /// period from index.xml, kontenplan.txt analysis, length flags, and finally an optional
        /// dtb_mandant2.csv. Errors in the firma.txt and index.xml steps appear in message boxes,
        /// errors in the kontenplan step are swallowed, and none of them stops the steps that
        /// follow.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, String ErkennungArt, Faktoren faktoren)
        {
            //*--------------Analyse Pfad----------*
            Analyse analyse = new Analyse();
            //*--------------Mandantenstammliste----------------*
            List<Mandantenstamm> mandantenstammliste = new List<Mandantenstamm>();

            FileInfo foI;
            List<string> listeDATEI = new List<string>();
            Mandantenstamm MSD = new Mandantenstamm();

            // In manual detection mode FremdanbieterCheckManuell checks the folder against
            // ProviderName and sets MSD.Result. Any other ErkennungArt skips that check and sets
            // Result to true.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, MSD);
            }
            else
            {
                MSD.Result = true;
            }

            // After a failed manual check the method returns at once with an empty Mandantennummer
            // when ErrorResult answers "OK". With any other answer the file steps in the else
            // branch are skipped, but the length flags and the dtb_mandant2.csv check at the end
            // still run.
            if (MSD.Result == false)
            {
                //Prüfung Providername
                string Result = analyse.ErrorResult(ProviderName);
                if (Result.ToString() == "OK")
                {
                    MSD.Mandantennummer = string.Empty;
                    mandantenstammliste.Add(MSD);
                    return mandantenstammliste;
                }
            }
            else
            {
                //*--------Prüfen, ob Index.xml mehr als einmal vorhanden------*
                List<String> IndexXmls = new List<string>();
                // The whole subtree is searched. File-name matching on Windows ignores case, so
                // Index.xml is found as well. More than one hit aborts with Result false, an empty
                // Mandantennummer and a message from Error_AnzahlJahre_Result, which receives the
                // count and the bare class name.
                IndexXmls = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();

                if (IndexXmls.Count > 1)
                {
                    string Result = MSD.Error_AnzahlJahre_Result(IndexXmls.Count, NameDerKlasse.Split('.').Last());
                    IndexXmls.Clear();
                    MSD.Mandantennummer = string.Empty;
                    MSD.Result = false;

                    mandantenstammliste.Add(MSD);
                    return mandantenstammliste;
                }

                //*-----------Mandantenstamm aus Firma.txt---------------*
                try
                {
                    // Every firma.txt below the folder is read. When there are several, each one
                    // overwrites the same MSD fields, so the last one enumerated wins.
                    foreach (var file in Directory.EnumerateFiles(PathZeitraum, "firma.txt".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        foI = new FileInfo(file);
                        string foITest = foI.Name;
                        string testString = foITest.ToLower();
                        listeDATEI.Clear();
                        listeDATEI = File.ReadAllLines(foI.FullName, encoding).ToList();

                        // Only line index 1 is used. The loop skips the header, and the i <= 1
                        // test ignores every later line, so a file with nothing but a header
                        // leaves the company fields untouched.
                        for (int i = 1; i < listeDATEI.Count; i++)
                        {
                            if (i <= 1)
                            {
                                var splitDatatStamm = listeDATEI[i].Split('\t');

                                // Fields are split on tabs and stripped of all double quotes;
                                // column 0 fills both Kurzbezeichnung and Name1. A line with fewer
                                // than eleven columns throws IndexOutOfRangeException. The catch
                                // below shows that as a message and leaves the fields assigned so
                                // far in place.
                                MSD.Kurzbezeichnung = splitDatatStamm[0].Replace("\"", "");
                                MSD.Name1 = splitDatatStamm[0].Replace("\"", "");
                                MSD.Name2 = splitDatatStamm[1].Replace("\"", "");
                                MSD.Name3 = splitDatatStamm[2].Replace("\"", "");
                                MSD.Strasse = splitDatatStamm[3].Replace("\"", "");
                                // Column 4 holds postcode and town separated by a space: element 0
                                // becomes Plz and the rest becomes Ort. A value without any space
                                // leaves Ort empty.
                                var splitO = splitDatatStamm[4].Replace("\"", "").Split(new[] { ' ' }, 2);
                                MSD.Plz = splitO[0];
                                MSD.Ort = splitO.Length > 1 ? splitO[1] : string.Empty;
                                MSD.EuLand = splitDatatStamm[5].Replace("\"", "");
                                MSD.Telefon1 = splitDatatStamm[6].Replace("\"", "");
                                MSD.Fax = splitDatatStamm[7].Replace("\"", "");
                                MSD.UstID = splitDatatStamm[8].Replace("\"", "");
                                // Slashes are removed from the tax number, and the euro sign in
                                // the currency column is replaced by the code EUR, so "€" becomes
                                // "EUR".
                                MSD.SteuerNummer = splitDatatStamm[9].Replace("\"", "").Replace("/", "");
                                MSD.Hauswaehrung = splitDatatStamm[10].Replace("\"", "").Replace("€", "EUR");
                                // PathOriginalFibu first points to the folder of firma.txt and is
                                // overwritten below with the folder of index.xml.
                                MSD.PathOriginalFibu = foI.DirectoryName;

                                MSD.Provider = NameDerKlasse.Split('.').Last();
                                MSD.Result = true;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                //*-------Mandantenstamm aus Index.xml----*
                try
                {
                    // The single index.xml left after the check above is parsed twice: first for
                    // the list of table URLs, then for each table's Validity entries.
                    foreach (var File in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        List<String> dateiNamen = new List<String>();

                        foI = new FileInfo(File);
                        MSD.PathOriginalFibu = foI.DirectoryName;

                        XmlDocument xmlDoc = new XmlDocument();
                        // Setting XmlResolver to null stops XmlDocument from resolving external
                        // DTDs or entities referenced in the file.
                        xmlDoc.XmlResolver = null;
                        try
                        {
                            xmlDoc.Load(foI.FullName);
                            // All URL elements anywhere under the root are collected and sorted
                            // with the default string comparer. That order decides which table's
                            // period is chosen later. If loading fails here, the empty catch
                            // leaves dateiNamen empty, no period is found, and indexing
                            // KontenZeitraeume below throws into the outer message box.
                            XmlNodeList urlNodes = xmlDoc.DocumentElement.GetElementsByTagName("URL");
                            for (int iCounter = 0, maxCounter = urlNodes.Count - 1; iCounter <= maxCounter; iCounter++)
                            {
                                dateiNamen.Add(urlNodes[iCounter].InnerXml);
                            }
                            dateiNamen = dateiNamen.OrderBy(q => q).ToList<string>();
                        }
                        catch (Exception)
                        {

                        }


                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> zeitraumListe = new List<Zeitraum>();
                        XmlDocument doc = new XmlDocument();
                        doc.XmlResolver = null;
                        doc.Load(foI.FullName);
                        // Finds Table elements at any depth below any Media element. Because the
                        // outer loop runs over the sorted names, tables are visited in name order,
                        // not in document order.
                        XmlNodeList nodeList = doc.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            for (int i = 0; i < dateiNamen.Count; i++)
                            {
                                foreach (XmlNode oKnoten in nodeList)
                                {
                                    // A Table without a URL child throws NullReferenceException
                                    // here. The empty catch around the whole loop then ends period
                                    // collection for all remaining names.
                                    if ((oKnoten.SelectSingleNode("URL").InnerText ?? "") == (dateiNamen[i] ?? ""))
                                    {
                                        var sZeitraunNodes = oKnoten.SelectSingleNode("Validity");

                                        try
                                        {
                                            // Only the first Validity child that has both From and
                                            // To produces a Zeitraum. Children missing either one
                                            // are passed over with continue, and break stops after
                                            // the first complete one. A table without Validity
                                            // throws, and the empty catch ignores it.
                                            foreach (XmlNode sZeitraumNode in sZeitraunNodes.ChildNodes)
                                            {
                                                zeitraum = new Zeitraum();
                                                zeitraum.Datei = dateiNamen[i];

                                                try
                                                {
                                                    zeitraum.Anfang = sZeitraumNode.SelectSingleNode("From").InnerText;
                                                    zeitraum.Ende = sZeitraumNode.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }
                                                zeitraumListe.Add(zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception)
                                        { }
                                    }
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }

                        List<String> KontenZeitraeume = new List<String>();

                        foreach (var ZR in zeitraumListe)
                        {
                            // Chooses the period of the first table, in sorted order, whose URL
                            // contains an uppercase K. The test is case-sensitive, so an
                            // all-lowercase URL never qualifies. If none qualifies,
                            // KontenZeitraeume stays empty, the indexing below throws, and the
                            // outer message box appears with the fiscal year still unset.
                            if (ZR.Datei.Contains("K"))
                            {
                                KontenZeitraeume.Add(ZR.Anfang + ";" + ZR.Ende);
                                break;
                            }
                        }

                        // Anfang and Ende were joined with ';' above, so element 0 is the start
                        // and element 1 is the end.
                        string[] separatedZeitraum = KontenZeitraeume[0].Split(';');

                        // Under the de-DE culture the '/' in a format stands for the culture's
                        // date separator '.', so a start written dd.MM.yyyy matches the first
                        // entry. Only the start value is tested; the end is then cut with the same
                        // positions.
                        var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        DateTime erg = new DateTime();

                        if (DateTime.TryParseExact(separatedZeitraum[0], formats, new System.Globalization.CultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out erg))
                        {
                            // Parsed case: the parts are cut by position from the original text,
                            // day at 0-1, month at 3-4 and year at 6-9, and the text itself is
                            // kept as WjBeginn or WjEnde. The DateTime in erg is not used.
                            MSD.WjBeginn = separatedZeitraum[0];
                            MSD.WjBeginnTag = separatedZeitraum[0].Substring(0, 2);
                            MSD.WjBeginnMonat = separatedZeitraum[0].Substring(3, 2);
                            MSD.WjBeginnJahr = separatedZeitraum[0].Substring(6, 4);
                            MSD.Jahr = MSD.WjBeginnJahr;
                            MSD.WjEnde = separatedZeitraum[1];
                            MSD.WjEndeTag = separatedZeitraum[1].Substring(0, 2);
                            MSD.WjEndeMonat = separatedZeitraum[1].Substring(3, 2);
                            MSD.WjEndeJahr = separatedZeitraum[1].Substring(6, 4);
                        }
                        else
                        {
                            // Fallback case: the value is read as yyyyMMdd, so the year sits at
                            // 0-3, the month at 4-5 and the day at 6-7. WjBeginn and WjEnde are
                            // rebuilt as day.month.year. A shorter value throws
                            // ArgumentOutOfRangeException into the outer catch.
                            MSD.WjBeginnTag = separatedZeitraum[0].Substring(6, 2);
                            MSD.WjBeginnMonat = separatedZeitraum[0].Substring(4, 2);
                            MSD.WjBeginnJahr = separatedZeitraum[0].Substring(0, 4);
                            MSD.Jahr = MSD.WjBeginnJahr;
                            MSD.WjBeginn = MSD.WjBeginnTag + "." + MSD.WjBeginnMonat + "." + MSD.WjBeginnJahr;

                            MSD.WjEndeTag = separatedZeitraum[1].Substring(6, 2);
                            MSD.WjEndeMonat = separatedZeitraum[1].Substring(4, 2);
                            MSD.WjEndeJahr = separatedZeitraum[1].Substring(0, 4);
                            MSD.WjEnde = MSD.WjEndeTag + "." + MSD.WjEndeMonat + "." + MSD.WjEndeJahr;
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                //*----------Prüfung Längen Personen- und Sachkonten-------*
                #region Prüfung_Längen_Sach_-_und_Personenkonten

                try
                {
                    List<String> list_dateien_kontenplan = new List<string>();
                    List<string> listeKontenplan = new List<string>();

                    List<int> debitorenLaengen = new List<int>();
                    List<int> kreditorenLaengen = new List<int>();
                    List<int> _LaengePersonenkonten = new List<int>();

                    // Only the first kontenplan.txt found is used. The searches below rely on
                    // fixed positions, column 1 for the description and column 0 for the number,
                    // and do not consult index.xml.
                    list_dateien_kontenplan = Directory.EnumerateFiles(PathZeitraum, "kontenplan.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();

                    int Spalte = 1;
                    int SpalteSpeicher = 0;

                    // Each special account starts empty and stays empty when no description
                    // matches. SkrParameter receives whatever was found.
                    string Kasse_1000 = string.Empty;
                    string Debitoren_15000 = string.Empty;
                    string EDVAnlagen_18000 = string.Empty;
                    string Geldtransit_1360 = string.Empty;
                    string Kreditoren_21000 = string.Empty;
                    string Saldenvortraege_2000 = string.Empty;
                    string Bank_1120 = string.Empty;

                    if (list_dateien_kontenplan.Count > 0)
                    {
                        listeKontenplan = File.ReadAllLines(list_dateien_kontenplan[0], encoding).ToList();

                        #region Bankkonto
                        // Each search scans data rows from index 1, lowercases the quote-free
                        // description, and takes the first row that starts with the given prefix;
                        // break keeps later matches from replacing it. The number goes through
                        // Int64 to drop leading zeros, so "000123" becomes "123". A non-numeric
                        // number throws and ends the whole block in the silent catch.
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank_1120 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                Bank_1120 = Convert.ToString(Convert.ToInt64(Bank_1120));
                                break;
                            }
                        }
                        #endregion Bankkonto

                        #region Debitorenkonto
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            // Same scan as above. Because prefixes are matched, the first
                            // description that begins with these words is used, even if more rows
                            // share the beginning.
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Debitoren_15000 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                Debitoren_15000 = Convert.ToString(Convert.ToInt64(Debitoren_15000));
                                break;
                            }
                        }
                        #endregion Debitorenkonto

                        #region Geldtransitkonto
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Geldtransit_1360 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                Geldtransit_1360 = Convert.ToString(Convert.ToInt64(Geldtransit_1360));
                                break;
                            }
                        }
                        #endregion Geldtransitkonto

                        #region Kassenkonto
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kasse_1000 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                Kasse_1000 = Convert.ToString(Convert.ToInt64(Kasse_1000));
                                break;
                            }
                        }
                        #endregion Kassenkonto

                        #region EDV_Anlagen_18000
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDVAnlagen_18000 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                EDVAnlagen_18000 = Convert.ToString(Convert.ToInt64(EDVAnlagen_18000));
                                break;
                            }
                        }
                        #endregion EDV_Anlagen_18000

                        #region Saldenvorträge_Sachkonten
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            // The prefix contains a comma and an umlaut, so it matches only when
                            // the file was decoded with the code page in encoding.
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                Saldenvortraege_2000 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                Saldenvortraege_2000 = Convert.ToString(Convert.ToInt64(Saldenvortraege_2000));
                                break;
                            }
                        }
                        #endregion Saldenvorträge_Sachkonten

                        #region Kreditorenkonto
                        for (int i = 1; i < listeKontenplan.Count; i++)
                        {
                            if (listeKontenplan[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                Kreditoren_21000 = listeKontenplan[i].Split('\t').ElementAt(SpalteSpeicher).Replace("\"", string.Empty);
                                Kreditoren_21000 = Convert.ToString(Convert.ToInt64(Kreditoren_21000));
                                break;
                            }
                        }
                        #endregion Kreditorenkonto

                        // SkrParameter receives the seven numbers in a fixed order: bank,
                        // receivables, transit, cash, EDV, carry-forward and payables, matching
                        // the local variable names. It runs only when a kontenplan.txt was found.
                        MSD.SkrParameter(MSD, Bank_1120, Debitoren_15000, Geldtransit_1360, Kasse_1000, EDVAnlagen_18000, Saldenvortraege_2000, Kreditoren_21000);
                    }


                    if (listeKontenplan.Count > 0)
                    {
                        // Length collection runs over every line, including the header. Column 2
                        // holds the account type, compared lowercased with "debitoren" and
                        // "kreditoren"; other types are ignored.
                        foreach (string listeKonto in listeKontenplan)
                        {
                            // The number is normalised through double, so "010001" becomes "10001"
                            // with length 5. A value that does not parse keeps its quote-free text
                            // and that text's length.
                            string KontoZahl = listeKonto.Split('\t').ElementAt(0).Replace("\"", string.Empty);
                            double d16;
                            if (Double.TryParse(KontoZahl, out d16))
                            {
                                KontoZahl = d16.ToString();
                            }

                            if (listeKonto.Split('\t').ElementAt(2).Replace("\"", string.Empty).ToLower() == "debitoren")
                            {
                                kreditorenLaengen.Add(KontoZahl.Length);
                                debitorenLaengen.Add(KontoZahl.Length);
                            }
                            else if (listeKonto.Split('\t').ElementAt(2).Replace("\"", string.Empty).ToLower() == "kreditoren")
                            {
                                _LaengePersonenkonten.Add(KontoZahl.Length);
                                debitorenLaengen.Add(KontoZahl.Length);
                            }
                        }
                    }
                    //*--------------Prüfung auf Sachkontenlänge------------*
                    MSD.Personen_Laengen(MSD, kreditorenLaengen, _LaengePersonenkonten, debitorenLaengen);
                    // If Personen_Laengen leaves Result false, the method returns at once with an
                    // empty Mandantennummer and skips the length flags and the dtb_mandant2.csv
                    // check.
                    if (MSD.Result == false)
                    {
                        MSD.Mandantennummer = string.Empty;
                        mandantenstammliste.Add(MSD);
                        return mandantenstammliste;
                    }

                    kreditorenLaengen.Clear();
                    _LaengePersonenkonten.Clear();
                    debitorenLaengen.Clear();
                    list_dateien_kontenplan.Clear();
                    listeKontenplan.Clear();
                }
                catch (Exception)
                {
                }
                #endregion Längen_Prüfung

            }

            //*--------LängenSachkonten und LängenPersonenkonten auf Ermittelt stellen-----------*
            if (!String.IsNullOrEmpty(MSD.LaengeSachkonten))
            {
                // A non-empty length value, whether set by the calls above or already present,
                // marks its kind as "ermittelt". An empty one leaves the Art field as it was.
                MSD.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (!String.IsNullOrEmpty(MSD.LaengePersonenkonten))
            {
                MSD.Art_Laenge_Personenkonten = "ermittelt";
            }

            //*---Prüfen, ob eine Ladedatei aus einem vgl. Standardprogramm/ Konverter vorhanden---*
            List<String> ListDateienMandant = new List<string>();
            // A dtb_mandant2.csv anywhere below the folder is handed to MandantenstammGespeichert
            // together with MSD. This runs last, after every detected field is set.
            ListDateienMandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList<string>();

            if (ListDateienMandant.Count > 0)
            {
                MSD.MandantenstammGespeichert(MSD, ListDateienMandant);
            }

            mandantenstammliste.Add(MSD);
            return mandantenstammliste;
        }

        /// <summary>
        /// Runs the import in a fixed order: locate the files, collect account numbers from the
        /// monthly figures, map columns from index.xml, then read accounts, postings and balances.
        /// Konten depends on Dict_Konten_Einzeln, and every reader depends on the column
        /// dictionaries, so this order must be kept. Each reader appends to
        /// thirdPartyProvidersImport and reports per-row errors through ErrorResult.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo foI;
            String Path_Kontenplan = String.Empty;
            String Path_Buchungen = String.Empty;
            String Path_Saldenliste = String.Empty;
            Dict_Konten_Einzeln.Clear();

            //*--FInden der erwarteten Dateien. IN den Variablen wird der komplette Pfad gespeichert--*
            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                // Every .txt file below Path_Import is considered, and lowercased names are
                // matched exactly. A path is stored only when its step is selected in faktoren, so
                // an empty path later means the file is missing or the step is off. With several
                // files of the same name, the last one enumerated is kept.
                foI = new FileInfo(file);
                string test = foI.Name.ToLower();

                if (test.Equals("kontenplan.txt"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        Path_Kontenplan = foI.FullName;
                    }
                }
                else if (test.Equals("kontoblattbuchungen.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Buchungen = foI.FullName;
                    }
                }
                else if (test.Equals("monatsverkehrszahlen.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        // The balance file is scanned here to fill Dict_Konten_Einzeln, before any
                        // column positions are known. The scan always takes field 0 as the account
                        // number, regardless of index.xml.
                        Path_Saldenliste = foI.FullName;

                        #region Ermittlung Einzelkonten aus Saldenliste
                        List<String> listeKonten = new List<string>();

                        try
                        {
                            //Lesen aller Zeilen einer Textdatei in einem List<string>
                            listeKonten = File.ReadAllLines(Path_Saldenliste, encoding).ToList();
                            //eine neue Liste enthält alle Werte der Liste, die ersten eins überschrungen werden. Die Überschrift wird rausgelassen
                            for (int i = 1; i < listeKonten.Count; i++)
                            {
                                #region variables Trennzeichen in der Saldenliste
                                string[] splitData = { };
                                StringReader stringReader;
                                TextFieldParser fieldParser;
                                #endregion variables Trennzeichen in der Saldenliste

                                #region Definieren Saldenliste
                                // Each line gets its own TextFieldParser over a StringReader. The
                                // first attempt honours quoted fields. A line with malformed
                                // quotes makes ReadFields throw, and the retry in the catch parses
                                // the same line again with quotes treated as plain text.
                                try
                                {
                                    stringReader = new StringReader(listeKonten[i]);
                                    fieldParser = new TextFieldParser(stringReader);
                                    fieldParser.Delimiters = new string[] { "\t" };
                                    fieldParser.TextFieldType = FieldType.Delimited;
                                    fieldParser.HasFieldsEnclosedInQuotes = true;

                                    using (var parser = fieldParser)
                                    {
                                        splitData = fieldParser.ReadFields();
                                        parser.Dispose();
                                    }
                                    stringReader.Dispose();
                                    stringReader = null;
                                }
                                catch (Exception)
                                {

                                    //Liest eine Zeile von der csv ein, ließt Text in ein Array lässt die Texterkennung weg und teilt diese dann auf
                                    stringReader = new StringReader(listeKonten[i]);
                                    fieldParser = new TextFieldParser(stringReader);
                                    fieldParser.Delimiters = new string[] { "\t" };
                                    fieldParser.TextFieldType = FieldType.Delimited;
                                    fieldParser.HasFieldsEnclosedInQuotes = false;

                                    using (var parser = fieldParser)
                                    {
                                        splitData = fieldParser.ReadFields();
                                        parser.Dispose();
                                    }
                                    stringReader.Dispose();
                                    stringReader = null;
                                }
                                #endregion Definieren Saldenliste

                                // The number goes through Int64, dropping quotes and leading
                                // zeros, so "001200" becomes "1200". This is the same form Konten
                                // produces for AltKonto through double, so the keys match. A
                                // non-numeric value ends the whole scan through the catch below
                                // with one message, and the keys from earlier lines stay.
                                string Konto = Convert.ToInt64(splitData[0].Replace("\"", "")).ToString();

                                // A repeated account line is ignored; the stored value 0 is never
                                // read.
                                if (!Dict_Konten_Einzeln.ContainsKey(Konto))
                                {
                                    Dict_Konten_Einzeln.Add(Konto, 0);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Import Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                        #endregion Ermittlung Einzelkonten aus Saldenliste
                    }
                }
            }
            //*---------Ermittlung der Spaltenreihenfolge-------*
            Datenfelder_Ermitteln(thirdPartyProvidersImport, faktoren);

            //*----Konten----*
            if (!String.IsNullOrEmpty(Path_Kontenplan))
            {
                // Konten runs only when kontenplan.txt was found and debtors, creditors or ledger
                // accounts are selected.
                Konten(Path_Kontenplan, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //*-----Buchungen-----*
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // In mode 0 of Aufbereitung_Buchungssatz, postings come from the single lines of
                // kontoblattbuchungen.txt. In mode 1 they are built from the monthly figures in
                // monatsverkehrszahlen.txt. Any other value creates no postings.
                if (!String.IsNullOrEmpty(Path_Buchungen))
                {
                    Buchungen(Path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!String.IsNullOrEmpty(Path_Saldenliste))
                {
                    Buchungen_Saldenliste(Path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            //*-----Saldenliste-----*
            if (!String.IsNullOrEmpty(Path_Saldenliste))
            {
                // Balances are read in both modes. In mode 0, Saldenliste also adds the
                // carry-forward postings that Buchungen_Saldenliste already creates in mode 1. A
                // missing or deselected balance file only shows an error box; the accounts and
                // postings read above are kept.
                Saldenliste(Path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Fills three maps from column name to column position, using the column descriptions in
        /// index.xml, so the readers can find fields by name. The maps are replaced on every call.
        /// When they stay empty, the posting and balance readers find no account column and skip
        /// every row.
        /// </summary>
        private void Datenfelder_Ermitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            String Index_xml = "index.xml";
            List<string> indexXml = new List<string>();
            // Only the first index.xml found is used. When there is none, the method returns with
            // empty maps and shows no message.
            indexXml = Directory.EnumerateFiles(faktoren.Path_Import, Index_xml.ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
            if (indexXml.Count > 0)
            {
                try
                {
                    FileInfo fileInfo = new FileInfo(indexXml.First<String>());
                    if (File.Exists(Path.Combine(fileInfo.FullName)))
                    {

                        XmlDocument doc = new XmlDocument();
                        doc.XmlResolver = null;
                        try
                        {
                            doc.Load(Path.Combine(fileInfo.FullName));
                            foreach (XmlNode oKnoten in doc.DocumentElement.SelectNodes("//Media//Table"))
                            {
                                // A table is recognised by its URL, compared lowercased.
                                // kontenplan.txt and kontoblattbuchungen.txt must match exactly,
                                // while the balance file only has to contain
                                // monatsverkehrszahlen.txt.
                                if ((oKnoten.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kontenplan.txt"))
                                {
                                    XmlNode vlNode = oKnoten.SelectSingleNode("VariableLength");

                                    try
                                    {
                                        // i is the column position. Each VariableLength child that
                                        // has a Name gets the next index in document order, so
                                        // Kontonummer, Kontobezeichnung and a third name get 0, 1
                                        // and 2. A child without a Name is skipped before i is
                                        // incremented and takes no position. A repeated name keeps
                                        // its first index, while i still advances.
                                        int i = 0;
                                        foreach (XmlNode feldname in vlNode.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();

                                            try
                                            {
                                                datenfeld.Feld = feldname.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                continue;
                                            }

                                            if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                            {
                                                thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, i);
                                            }
                                            i++;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // A table without VariableLength throws here, and continue
                                        // moves on to the next Table, skipping the remaining URL
                                        // tests for this one.
                                        continue;
                                    }

                                }
                                if ((oKnoten.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kontoblattbuchungen.txt"))
                                {
                                    XmlNode vlNode = oKnoten.SelectSingleNode("VariableLength");

                                    try
                                    {
                                        int i = 0;
                                        foreach (XmlNode feldname in vlNode.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();

                                            try
                                            {
                                                datenfeld.Feld = feldname.SelectSingleNode("Name").InnerText;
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
                                        continue;
                                    }

                                }
                                if ((oKnoten.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("monatsverkehrszahlen.txt"))
                                {
                                    XmlNode vlNode = oKnoten.SelectSingleNode("VariableLength");

                                    try
                                    {
                                        int i = 0;
                                        foreach (XmlNode feldname in vlNode.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();

                                            try
                                            {
                                                datenfeld.Feld = feldname.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                continue;
                                            }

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
                        catch (Exception ex)
                        {

                            // An error while loading or querying ends the mapping with an error
                            // box. Entries added so far stay, and DatenEinlesen carries on with
                            // them.
                            MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                                "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                                "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                    }
                    else
                    {
                        MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                            "Datenfelder ermitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                    indexXml.Clear();

                }
                catch (Exception)
                {
                    MessageBox.Show("Fehlerhafte index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                        "Datenfelder ermitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Creates master records from kontenplan.txt. Each row whose normalised number is in
        /// Dict_Konten_Einzeln is converted through kontenrahmen_Alt and becomes a ledger account,
        /// with an optional sub-account, a debtor or a creditor, depending on AltKonto times
        /// Multiplikator_Sachkonten. Unconvertible or out-of-range accounts go to the shared hint
        /// lists, and the four result lists are sorted numerically at the end.
        /// </summary>
        private void Konten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //*-------Einlesen Kontobezeichnung mit dem Array----------*
            String[] buchungssätze = { "\t" };
            List<string[]> kontoBezeichnung = new List<string[]>();
            // PrepareData receives the path, the tab separator and the shared encoding and returns
            // one string array per line; the first array is the header.
            kontoBezeichnung = Faktoren.PrepareData(path, buchungssätze, encoding);

            int z = 0;
            // Skip(1) drops the header. z counts data rows from 1 and is passed to ErrorResult so
            // the failing row can be named.
            foreach (string[] s3 in kontoBezeichnung.Skip(1)) //Kopfzeile überspringen
            {
                z++;

                Sachkonto sachkontenstamm = new Sachkonto();

                Unterkonto Unterkonto_Stamm = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                int iKontonummer;

                try
                {
                    // Master records are dated at Wj_Beginn and carry the new client number; the
                    // person account receives the same two values.
                    sachkontenstamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkontenstamm.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = sachkontenstamm.BUCHUNGSDATUMTAG;
                    personenkonto.MANDANT = sachkontenstamm.MANDANT;

                    // AltKonto is normalised through double, so "0001200" becomes "1200" and
                    // matches the keys stored by the balance scan. Without a Kontonummer column,
                    // AltKonto is never taken from the row.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out iKontonummer))
                    {
                        /*-------SachkontenstammKONTO umschreiben und mit Fibu_Neu_Felder belegen-----*/
                        sachkontenstamm.AltKonto = s3[iKontonummer].Replace("\"", "");
                        double d2;
                        if (Double.TryParse(sachkontenstamm.AltKonto, out d2))
                        {
                            sachkontenstamm.AltKonto = d2.ToString();
                        }

                    }

                    // Accounts missing from the balance file are skipped without any notice;
                    // without account numbers from a balance file every account is taken.
                    if (Dict_Konten_Einzeln.Count == 0 || Dict_Konten_Einzeln.ContainsKey(sachkontenstamm.AltKonto))
                    {
                        /*-------SachkontenstammKONTO umschreiben und mit Fibu_Neu_Felder belegen-----*/
                        sachkontenstamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkontenstamm.AltKonto, faktoren.KrWechselAktiv);

                        double d2;
                        // A non-numeric KONTO from Konverter_Konto_Kontenplan rejects the account.
                        // Without an active chart change it is flagged Abgelehnt and listed in
                        // Liste_Hinweis_Konten_Sachkonten; with an active change it is dropped
                        // without a listing.
                        if (!double.TryParse(sachkontenstamm.KONTO, out d2))
                        {
                            #region KR-Wechsel_Konto_wird_abgelehnt
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkontenstamm.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkontenstamm);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true) { continue; }
                            #endregion KR-Wechsel_Konto_wird_abgelehnt
                        }

                        // iKontonummer is reused for every lookup and now holds the position of
                        // the description column.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontobezeichnung", out iKontonummer))
                        {
                            sachkontenstamm.KURZBEZ = s3[iKontonummer].Replace("\"", "");
                            sachkontenstamm.BEZEICHNUNG = sachkontenstamm.KURZBEZ;
                        }

                        #region SachUndUnterkonto
                        // A converted number with a dot carries a sub-account: "1200.5" gives
                        // KONTO "1200" and sub-account "5". The sub-account receives the
                        // description, and the ledger record's names are then cleared.
                        string[] separatedSachUndUnterkonto = sachkontenstamm.KONTO.Split('.');

                        if (separatedSachUndUnterkonto.Length > 1)
                        {
                            sachkontenstamm.KONTO = separatedSachUndUnterkonto[0];

                            Unterkonto_Stamm.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn,
                                separatedSachUndUnterkonto[1], sachkontenstamm.BEZEICHNUNG, separatedSachUndUnterkonto[0]);

                            sachkontenstamm.KURZBEZ = "";
                            sachkontenstamm.BEZEICHNUNG = "";
                        }
                        #endregion SachUndUnterkonto

                        //*-----Prüfung ob das Konto evtl. eingekürzt werden muss----*
                        double d27;
                        // Only a numeric KONTO reaches Sachkonto_Nummern_Erweitern, which receives
                        // the whole record and faktoren.
                        if (Double.TryParse(sachkontenstamm.KONTO, out d27))
                        {
                            sachkontenstamm.Sachkonto_Nummern_Erweitern(sachkontenstamm, faktoren);
                        }

                        #region Sachkonten
                        // Classification uses the original AltKonto scaled by
                        // Multiplikator_Sachkonten, not the converted KONTO. With multiplier 10
                        // and a debtor range starting at 100000, AltKonto 1200 gives 12000, which
                        // is below that start, so type "S". 15000 gives 150000, which is a debtor
                        // when it lies above Neu_Skr_Bis_Sachkonten and below
                        // Neu_Skr_Von_Kreditoren. Everything else is treated as a creditor.
                        if ((Convert.ToInt64(sachkontenstamm.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            sachkontenstamm.TypKonto = "S";
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkontenstamm);

                            #region Unterkonto
                            // The sub-account is kept only in the ledger branch and only when its
                            // SATZARTUKTO is "UK"; debtor and creditor rows never add one.
                            if (Unterkonto_Stamm.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto_Stamm);
                            }
                            #endregion Unterkonto
                        }
                        #endregion Sachkonten

                        #region Debitoren
                        else if ((Convert.ToInt64(sachkontenstamm.AltKonto) * faktoren.Multiplikator_Sachkonten) > faktoren.Neu_Skr_Bis_Sachkonten && (Convert.ToInt64(sachkontenstamm.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            personenkonto.AltKonto = sachkontenstamm.AltKonto;

                            double d12;
                            if (double.TryParse(personenkonto.AltKonto, out d12))
                            {
                                personenkonto.AltKonto = d12.ToString();
                            }

                            // Debtor numbers are converted again, starting from AltKonto, through
                            // Konverter_Konto_Personenkonten.
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                            #region Multiplikator

                            // A multiplier above 1 scales the converted number, so 10001 × 10
                            // gives 100010. A multiplier of 1 or less leaves the number as
                            // returned.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            #endregion

                            //wenn Personenkonto keinen Sachkontobereich trifft
                            if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren) || ((Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)))
                            {
                                // A debtor number outside
                                // Neu_Skr_Von_Debitoren..Neu_Skr_Bis_Debitoren opens the
                                // Error_Multiplizieren dialog. OK lists the account in
                                // Liste_Hinweis_Konten_Personenkonten and goes on with the next
                                // row. Any other answer returns at once, leaving the remaining
                                // rows unread and the lists unsorted.
                                DialogResult drPersonenkonto = personenkonto.Error_Multiplizieren("Debitoren");

                                if (drPersonenkonto == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }

                            // The names come from the ledger record, so when the sub-account split
                            // above has cleared them, the debtor gets empty names as well.
                            personenkonto.KURZBEZ = sachkontenstamm.KURZBEZ;
                            personenkonto.BEZEICHNUNG = sachkontenstamm.KURZBEZ;
                            personenkonto.TypKonto = "D";
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        }
                        #endregion Debitoren

                        #region Kreditoren
                        else
                        {

                            // Follows the debtor branch, using the creditor range
                            // Neu_Skr_Von_Kreditoren..Neu_Skr_Bis_Kreditoren, the dialog label
                            // "Kreditoren" and type "K".
                            personenkonto.AltKonto = sachkontenstamm.AltKonto;
                            double d12;
                            if (double.TryParse(personenkonto.AltKonto, out d12))
                            {
                                personenkonto.AltKonto = d12.ToString();
                            }

                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                            #region Multiplikator

                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            #endregion

                            //wenn Personenkonto keinen Sachkontobereich trifft
                            if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) || ((Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)))
                            {
                                DialogResult drPersonenkonto = personenkonto.Error_Multiplizieren("Kreditoren");

                                if (drPersonenkonto == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }

                            personenkonto.KURZBEZ = sachkontenstamm.KURZBEZ;
                            personenkonto.BEZEICHNUNG = sachkontenstamm.KURZBEZ;
                            personenkonto.TypKonto = "K";
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        }
                        #endregion Kreditoren
                    }
                }
                catch (Exception ex)
                {
                    // Any exception in a row, such as a non-numeric AltKonto in the range test, is
                    // passed to ErrorResult with the row number. "OK" goes on with the next row;
                    // any other answer returns without sorting.
                    string result = sachkontenstamm.ErrorResult(ex, z);

                    if (result.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            //*-----Konten Sortierung de Listen----*
            kontoBezeichnung.Clear();

            // The lists are re-sorted by numeric KONTO, which replaces the list objects held by
            // thirdPartyProvidersImport. Every KONTO must convert to Int64, otherwise the
            // exception leaves this method.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each line of kontoblattbuchungen.txt into one Buchung on the converted account.
        /// GEGENKONTO is always replaced by Neu_Skr_VerrechnungsKonto or by one of the
        /// carry-forward accounts, and the source counter account is kept in BU_FREIESFELD1. Lines
        /// on skipped or rejected accounts, and lines with a zero amount, are dropped. Fields are
        /// located by name through Dict_Buchungen.
        /// </summary>
        private void Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //*-------Einlesen Buchungen  mit dem Array----------*
            String[] buchungssätze = { "\t" };
            List<string[]> liste_buchungen = new List<string[]>();
            liste_buchungen = Faktoren.PrepareData(path, buchungssätze, encoding);

            int z = 0;
            // The header row is skipped; z numbers the data rows from 1 for ErrorResult.
            foreach (string[] s3 in liste_buchungen.Skip(1))
            {
                z++;

                Buchung buchungstamm = new Buchung();

                Unterkonto Unterkonto_Stamm = new Unterkonto();

                int iKontonummer;

                try
                {
                    buchungstamm.MANDANT = faktoren.Mandant_Nummer_Neu;


                    #region Konto
                    // Without a Konto column, every line is skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out iKontonummer))
                    {
                        //*---------Konto-------*
                        buchungstamm.AltKonto = s3[iKontonummer].Replace("\"", "");

                        double d14;
                        if (Double.TryParse(buchungstamm.AltKonto, out d14))
                        {
                            buchungstamm.AltKonto = d14.ToString();
                        }

                        #region Überschlagen_von_Konten
                        // Accounts on the skip list of kontenrahmen_Alt drop the whole line. A
                        // numeric number is passed in Int64 form; any other text is passed as it
                        // stands.
                        bool Konto = false;
                        double Dtest;
                        if (Double.TryParse(buchungstamm.AltKonto, out Dtest))
                        {
                            Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungstamm.AltKonto).ToString());
                        }
                        else
                        {
                            Konto = kontenrahmen_Alt.SkipKonto_Check(buchungstamm.AltKonto);
                        }

                        if (Konto == true)
                        {
                            continue;
                        }

                        #endregion Überschlagen_von_Konten

                        #region Ermittlung Buchungskonto
                        // Ermitteln_Konto converts AltKonto with faktoren and kontenrahmen_Alt and
                        // also receives Unterkonto_Stamm. A rejected account goes to
                        // Liste_Hinweis_Konten_Buchungen instead of the postings.
                        buchungstamm.KONTO = buchungstamm.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto_Stamm).ToString();

                        if (buchungstamm.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungstamm);
                            continue;
                        }
                        #endregion Ermittlung Buchungskonto
                    }
                    else { continue; }
                    #endregion Konto

                    #region Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gkto", out iKontonummer))
                    {
                        {
                            // The counter account must be an integer; otherwise Convert.ToInt64
                            // throws and the row goes to ErrorResult. A value of 0 is replaced by
                            // Neu_Skr_VerrechnungsKonto before the skip check.
                            buchungstamm.AltGegenkonto = Convert.ToInt64(s3[iKontonummer].Replace("\"", "")).ToString();

                            double d12;
                            if (Double.TryParse(buchungstamm.AltGegenkonto, out d12))
                            {
                                buchungstamm.AltGegenkonto = d12.ToString();
                            }

                            if (buchungstamm.AltGegenkonto == "0")
                            {
                                buchungstamm.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            }


                            // A counter account on the skip list drops the whole line, not only
                            // the counter side.
                            bool Konto = false;
                            double Dtest;
                            if (Double.TryParse(buchungstamm.AltGegenkonto, out Dtest))
                            {
                                Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungstamm.AltGegenkonto).ToString());
                            }
                            else
                            {
                                Konto = kontenrahmen_Alt.SkipKonto_Check(buchungstamm.AltGegenkonto);
                            }

                            if (Konto == true)
                            {
                                continue;
                            }

                            // The source counter account is kept in BU_FREIESFELD1, because
                            // GEGENKONTO is set further down from the fixed accounts.
                            buchungstamm.BU_FREIESFELD1 = buchungstamm.AltGegenkonto;
                        }
                    }
                    #endregion Gegenkonto

                    #region Buchungsdatum
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Datum", out iKontonummer))
                    {
                        //*-----Buchungsdatum------*
                        buchungstamm.BELEGDATUM = s3[iKontonummer].Replace("\"", "");
                        // Convert.ToDateTime and DateTime.Parse use the current culture, so the
                        // date text must be in the machine's date format.
                        // BelegdatumsPruefung_mit_BuchungsdatumTag receives the parsed date and
                        // faktoren before the text is copied to BUCHUNGSDATUMTAG.
                        buchungstamm.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungstamm.BELEGDATUM), faktoren);
                        buchungstamm.BUCHUNGSDATUMTAG = buchungstamm.BELEGDATUM;
                        // Calendar year and month come from the same text. WjMonat is the calendar
                        // month itself, so a posting in the seventh month gets 7, with no shift
                        // for a fiscal year that starts later.
                        buchungstamm.KaldenderJahrJahr = DateTime.Parse(buchungstamm.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungstamm.KaldenderJahrMonat = DateTime.Parse(buchungstamm.BUCHUNGSDATUMTAG).Month.ToString();

                        //*------Ermittlung Wirtschaftsjahr-----*
                        buchungstamm.WjMonat = DateTime.Parse(buchungstamm.BUCHUNGSDATUMTAG).Month;
                    }
                    #endregion Buchungsdatum

                    #region Belegnummer
                    //*------Belegnummer------*
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out iKontonummer))
                    {
                        buchungstamm.BELEGNR = s3[iKontonummer].Replace("\"", "");
                    }
                    #endregion Belegnummer

                    #region Buchungstext
                    //*-----Buchungstext------*
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out iKontonummer))
                    {
                        // Semicolons are removed along with the quotes.
                        buchungstamm.BUCHUNGSTEXT = s3[iKontonummer].Replace("\"", "").Replace(";", "");
                    }
                    #endregion Buchungstext

                    #region Betrag
                    //*----Betrag-----*
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out iKontonummer))
                    {
                        buchungstamm.BetragSoll = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out iKontonummer))
                    {
                        buchungstamm.BetragHaben = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }

                    // The amount is debit minus credit, rounded to two places. Debit 100.00 with
                    // credit 0 gives 100.00, and debit 0 with credit 40.00 gives -40.00. Equal
                    // sides give 0, and that line is dropped.
                    buchungstamm.BETRAG = Math.Round(buchungstamm.BetragSoll - buchungstamm.BetragHaben, 2);

                    if (buchungstamm.BETRAG == 0)
                    {
                        continue;
                    }
                    #endregion Betrag

                    #region Kostenstelle
                    //*----Kostenstelle-----*
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle", out iKontonummer))
                    {
                        // An empty cost centre stays empty, and an integer is kept as text.
                        // Anything else becomes "99999" in both KOST1 and GKOST1.
                        if (String.IsNullOrEmpty(s3[iKontonummer].Replace("\"", "")))
                        {
                            buchungstamm.KOST1 = "";
                        }
                        else
                        {
                            buchungstamm.KOST1 = s3[iKontonummer].Replace("\"", "");

                            long d165 = 0;
                            if (long.TryParse(buchungstamm.KOST1, out d165))
                            {
                                //Wert in Kost1 als NUMMER. Wird nicht geändert
                                buchungstamm.KOST1 = buchungstamm.KOST1;
                            }
                            else
                            {
                                //Wert in Kost1 nicht nummerisch. Platzhalter wird gesetzt
                                buchungstamm.KOST1 = "99999";
                                buchungstamm.GKOST1 = "99999";
                            }
                        }
                    }

                    //Wenn KOSTENSTELLE  in der Datei "dtb_Kostenstelle.csv" enthalten ist, wird diese ersetzt.
                    // Wenn in der dtb_Kostenstelle nicht vorhanden bleibt die jetzte Kostenstelle bestehen.
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchungstamm.KOST1))
                    {
                        // A mapping in Dict_Kost1 replaces the cost centre, including the "99999"
                        // value when that is mapped, and GKOST1 takes the same value.
                        buchungstamm.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchungstamm.KOST1];
                        buchungstamm.GKOST1 = buchungstamm.KOST1;
                    }
                    #endregion Kostenstelle

                    #region UstIdNr
                    //*----UStID----*
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStId Nr", out iKontonummer))
                    {
                        buchungstamm.BUCH_USTID = s3[iKontonummer].Replace("\"", "");
                    }
                    #endregion UstIdNr

                    #region USt
                    //*----USt-----*
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USt", out iKontonummer))
                    {
                        // VAT amount and rate are stored as text in free fields 2 and 3, without
                        // conversion.
                        buchungstamm.BU_FREIESFELD2 = s3[iKontonummer].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USt Satz", out iKontonummer))
                    {
                        buchungstamm.BU_FREIESFELD3 = s3[iKontonummer].Replace("\"", "");
                    }
                    #endregion USt

                    #region Konten_Sonderregelung
                    // The counter account is compared with the three carry-forward accounts as a
                    // number, so "9000" equals 9000. On a match, GEGENKONTO becomes that account,
                    // the key is "7", and BETRAG is copied to BetragSaldovortrag. Every other line
                    // posts against Neu_Skr_VerrechnungsKonto with key "4".
                    if ((Convert.ToInt64(buchungstamm.AltGegenkonto) == faktoren.Neu_Skr_Sv_Sach))
                    {
                        buchungstamm.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        buchungstamm.BUCHUNGSSL = "7";
                        buchungstamm.BetragSaldovortrag = buchungstamm.BETRAG;
                    }
                    else if ((Convert.ToInt64(buchungstamm.AltGegenkonto) == faktoren.Neu_Skr_Sv_Deb))
                    {
                        buchungstamm.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        buchungstamm.BUCHUNGSSL = "7";
                        buchungstamm.BetragSaldovortrag = buchungstamm.BETRAG;
                    }
                    else if ((Convert.ToInt64(buchungstamm.AltGegenkonto) == faktoren.Neu_Skr_Sv_Kred))
                    {
                        buchungstamm.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        buchungstamm.BUCHUNGSSL = "7";
                        buchungstamm.BetragSaldovortrag = buchungstamm.BETRAG;
                    }
                    else
                    {
                        buchungstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungstamm.BUCHUNGSSL = "4";
                    }
                    #endregion Konten_Sonderregelung

                    thirdPartyProvidersImport.ListeBuchung.Add(buchungstamm);
                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception with row number z. "OK" goes on with the
                    // next line; otherwise the method returns, and postings already added remain.
                    string result = buchungstamm.ErrorResult(ex, z);

                    if (result.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            liste_buchungen.Clear();
        }


        /// <summary>
        /// Mode 1 posting source: each balance line becomes up to 25 postings on the converted
        /// account. One is for a non-zero opening balance, against the matching carry-forward
        /// account with key "7". The others are one per non-zero monthly debit or credit, against
        /// Neu_Skr_VerrechnungsKonto with key "4". Month 13 is folded into month 12 first.
        /// </summary>
        private void Buchungen_Saldenliste(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //*------Einlesen der Saldenliste-------*
            String[] buchungssätze = { "\t" };
            List<string[]> monatsverkehrszahlen = new List<string[]>();
            monatsverkehrszahlen = Faktoren.PrepareData(path, buchungssätze, encoding);

            int z = 0;
            foreach (string[] s3 in monatsverkehrszahlen.Skip(1))
            {
                z++;

                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                int iKontonummer;
                // s is never changed, so every posting built here gets BUCHUNGSKREIS 0.
                int s = 0;
                // altKonto, konto and Ukonto keep the converted numbers from the first Buchung, so
                // the new Buchung objects created below can copy them.
                string altKonto = string.Empty;
                string konto = string.Empty;
                string Ukonto = string.Empty;


                try
                {
                    #region Konto
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out iKontonummer))
                    {
                        //*----Kontonummer----*
                        buchung.AltKonto = s3[iKontonummer].Replace("\"", string.Empty);
                        double d12;
                        if (double.TryParse(buchung.AltKonto, out d12))
                        {
                            buchung.AltKonto = d12.ToString();
                        }

                        #region Überschlagen_von_Konten
                        bool Konto = false;
                        double Dtest;
                        if (Double.TryParse(buchung.AltKonto, out Dtest))
                        {
                            Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            Konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (Konto == true)
                        {
                            continue;
                        }
                        #endregion Überschlagen_von_Konten

                        #region Ermittlung Buchungskonto
                        // Conversion and rejection work as in Buchungen. Only this first Buchung
                        // goes to the hint list, and the line produces no postings.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        //*---Kontonummern speichern----*
                        altKonto = buchung.AltKonto;
                        konto = buchung.KONTO;
                        // The sub-account number is copied as well, so every generated posting
                        // carries it.
                        Ukonto = buchung.UKONTO_KONTO;
                        #endregion Ermittlung Buchungskonto

                        // A line whose converted account is itself one of the carry-forward
                        // accounts is skipped completely and yields neither an opening nor a
                        // monthly posting.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            continue;
                        }

                    }
                    else { continue; }
                    #endregion Konto

                    #region Saldenvortrag
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Soll", out iKontonummer))
                    {
                        saldo.EbSoll = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Haben", out iKontonummer))
                    {
                        saldo.EbHaben = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    // Opening balance is carried debit minus carried credit, rounded: 500.00 and
                    // 200.00 give 300.00, and the reverse gives -300.00.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                    #endregion Saldenvortrag

                    #region Monatssalden
                    /*-------Monat 01---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Soll", out iKontonummer))
                    {
                        // Each month's debit and credit are read separately; a missing column
                        // leaves that field unread.
                        saldo.Soll01 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Haben", out iKontonummer))
                    {
                        saldo.Haben01 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 02---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Soll", out iKontonummer))
                    {
                        saldo.Soll02 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Haben", out iKontonummer))
                    {
                        saldo.Haben02 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 03---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Soll", out iKontonummer))
                    {
                        saldo.Soll03 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Haben", out iKontonummer))
                    {
                        saldo.Haben03 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 04---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Soll", out iKontonummer))
                    {
                        saldo.Soll04 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Haben", out iKontonummer))
                    {
                        saldo.Haben04 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 05--------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Soll", out iKontonummer))
                    {
                        saldo.Soll05 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Haben", out iKontonummer))
                    {
                        saldo.Haben05 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 06--------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Soll", out iKontonummer))
                    {
                        saldo.Soll06 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Haben", out iKontonummer))
                    {
                        saldo.Haben06 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 07--------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Soll", out iKontonummer))
                    {
                        saldo.Soll07 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Haben", out iKontonummer))
                    {
                        saldo.Haben07 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 08---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Soll", out iKontonummer))
                    {
                        saldo.Soll08 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Haben", out iKontonummer))
                    {
                        saldo.Haben08 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 09---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Soll", out iKontonummer))
                    {
                        saldo.Soll09 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Haben", out iKontonummer))
                    {
                        saldo.Haben09 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 10----------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Soll", out iKontonummer))
                    {
                        saldo.Soll10 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Haben", out iKontonummer))
                    {
                        saldo.Haben10 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 11----------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Soll", out iKontonummer))
                    {
                        saldo.Soll11 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Haben", out iKontonummer))
                    {
                        saldo.Haben11 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 12----------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Soll", out iKontonummer))
                    {
                        saldo.Soll12 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Haben", out iKontonummer))
                    {
                        saldo.Haben12 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    //*-------Monat 13----------*
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Soll", out iKontonummer))
                    {
                        saldo.Soll13 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Haben", out iKontonummer))
                    {
                        saldo.Haben13 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }

                    //Monat 12 und 13 addieren und Monat 13 löschen
                    saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13, 2);
                    // Month 13 is added into month 12 and then set to zero. Soll12 100.00 plus
                    // Soll13 25.50 gives 125.50, so those amounts appear as month-12 postings, and
                    // no month-13 posting is made.
                    saldo.Soll13 = 0;

                    saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13, 2);
                    saldo.Haben13 = 0;
                    #endregion Monatssalden

                    #region Buchung
                    // Postings are produced only when a converted account number is present.
                    if (!String.IsNullOrEmpty(konto))
                    {
                        if (saldo.EbSaldo != 0)
                        {
                            //*---------EB Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            // The opening balance's counter account is chosen from AltKonto.
                            // Scaled by Multiplikator_Sachkonten and at most
                            // Neu_Skr_Bis_Sachkonten, it gets Neu_Skr_Sv_Sach. Scaled by
                            // Multiplikator_Personenkonten and inside the debtor range, it gets
                            // Neu_Skr_Sv_Deb. Otherwise it gets Neu_Skr_Sv_Kred. The bounds are
                            // inclusive here.
                            if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren && (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }

                            // The opening balance keeps its sign, so a credit balance of -300.00
                            // is posted as -300.00 on KONTO.
                            buchung.BETRAG = saldo.EbSaldo;
                            buchung.WjMonat = 1;
                            // BuchungsMonat turns fiscal month 1 into a date. ToShortDateString
                            // writes it in the current culture, and DateTime.Parse reads it back
                            // for calendar month and year, so both steps rely on the same culture.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // BELEGNR joins account and fiscal month, so KONTO "1200" in month 3
                            // gives "1200_3". The opening posting and the month-1 postings of an
                            // account share "1200_1".
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Each non-zero side of a month gets its own posting. A month with 100.00
                        // debit and 40.00 credit yields +100.00 and -40.00, not one net posting of
                        // 60.00.
                        if (saldo.Soll01 != 0)
                        {
                            //*---------Soll_01 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll01;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben01 != 0)
                        {
                            //*---------Haben_01 Saldo--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Credit figures are negated, so 40.00 becomes -40.00.
                            buchung.BETRAG = (saldo.Haben01 * -1);
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Months 2 to 12 repeat the same pattern; only the field read and WjMonat
                        // change.
                        if (saldo.Soll02 != 0)
                        {
                            //*---------Soll_02 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll02;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben02 != 0)
                        {
                            //*---------Soll_02 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben02 * -1);
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll03 != 0)
                        {
                            //*---------Soll_03 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll03;
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben03 != 0)
                        {
                            //*---------Soll_03 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben03 * -1);
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll04 != 0)
                        {
                            //*---------Soll_04 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll04;
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben04 != 0)
                        {
                            //*---------Soll_04 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben04 * -1);
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll05 != 0)
                        {
                            //*---------Soll_05 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll05;
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben05 != 0)
                        {
                            //*---------Soll_05 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben05 * -1);
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll06 != 0)
                        {
                            //*---------Soll_06 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll06;
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben06 != 0)
                        {
                            //*---------Soll_06 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben06 * -1);
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll07 != 0)
                        {
                            //*---------Soll_07 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll07;
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben07 != 0)
                        {
                            //*---------Soll_07 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben07 * -1);
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll08 != 0)
                        {
                            //*---------Soll_08 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll08;
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben08 != 0)
                        {
                            //*---------Soll_08 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben08 * -1);
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll09 != 0)
                        {
                            //*---------Soll_09 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll09;
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben09 != 0)
                        {
                            //*---------Soll_09 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben09 * -1);
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll10 != 0)
                        {
                            //*---------Soll_10 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll10;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        }
                        if (saldo.Haben10 != 0)
                        {
                            //*---------Soll_10 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben10 * -1);
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll11 != 0)
                        {
                            //*---------Soll_11 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll11;
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben11 != 0)
                        {
                            //*---------Soll_11 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben11 * -1);
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll12 != 0)
                        {
                            //*---------Soll_12 Saldo-------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Soll12 already includes month 13 from the folding above, and Haben12
                            // below does too.
                            buchung.BETRAG = saldo.Soll12;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben12 != 0)
                        {
                            //*---------Soll_12 Haben--------*
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = s;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = konto;
                            buchung.UKONTO_KONTO = Ukonto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (saldo.Haben12 * -1);
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    #endregion Buchung
                }
                catch (Exception ex)
                {
                    // buchung is whichever Buchung was created last for this line; it is used only
                    // to report the error through ErrorResult with row number z. "OK" goes on with
                    // the next line; otherwise the method returns, keeping the postings already
                    // added.
                    string result = buchung.ErrorResult(ex, z);
                    if (result.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }
            monatsverkehrszahlen.Clear();
        }

        /// <summary>
        /// Builds one Saldo for each line of monatsverkehrszahlen.txt, holding the opening balance,
        /// all monthly figures, the yearly totals and the end balance, and puts it into the ledger,
        /// debtor or creditor balance list. In posting mode 0 it also adds one carry-forward
        /// posting for every non-zero opening balance. Mode 1 already created those in
        /// Buchungen_Saldenliste.
        /// </summary>
        private void Saldenliste(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //*-------Einlesen der Zeilen mit dem Array----------*
            String[] spltSaldenliste = { "\t" };
            List<string[]> lst_Saldenliste = new List<string[]>();
            // Read with the same tab separator and encoding as the other files; the header row is
            // skipped below.
            lst_Saldenliste = Faktoren.PrepareData(path, spltSaldenliste, encoding);

            int z = 0;
            foreach (string[] s3 in lst_Saldenliste.Skip(1))
            {
                z++;

                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();

                int iKontonummer;

                try
                {

                    // Balances carry Wj_Ende as their date, and the clearing account
                    // Neu_Skr_VerrechnungsKonto as Gegenkonto.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out iKontonummer))
                    {
                        //*-----Kontonummer------*
                        saldo.AltKonto = s3[iKontonummer].Replace("\"", "");
                        // AltKonto keeps the file text with only the quotes removed. The converted
                        // KONTO loses any sub-account part after a dot, so "1200.5" is recorded as
                        // "1200", and a sub-account balance lands on its main number.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);

                        string[] separatedSachUndUnterkonto = saldo.KONTO.Split('.');

                        if (separatedSachUndUnterkonto.Length > 1)
                        {
                            saldo.KONTO = separatedSachUndUnterkonto[0];
                        }

                        // NEU_KontoNummernErweiternKonto needs KONTO as Int64. A non-numeric
                        // converted number throws, and the line goes to ErrorResult.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else { continue; }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontobezeichnung", out iKontonummer))
                    {
                        //*------Kontobezeichnung-----*
                        saldo.BEZEICHNUNG = s3[iKontonummer].Replace("\"", "");
                    }

                    // The "Datum gebucht bis" value is stored as text without parsing.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Datum gebucht bis", out iKontonummer))
                    {
                        //*------Datum gebucht bis------*
                        saldo.DatumGebuchtHoechst = s3[iKontonummer].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Soll", out iKontonummer))
                    {
                        //*------Saldovortag Sol------*
                        saldo.EbSoll = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Haben", out iKontonummer))
                    {
                        //*------Saldovortag Haben------*
                        saldo.EbHaben = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    //*------Saldo_Vortrag------*
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    // The yearly Soll and Haben figures are stored as they are read. EndSaldo is
                    // not taken from them but rebuilt from the monthly values below.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Jahressaldo Soll", out iKontonummer))
                    {
                        //*-------Jahressaldo_Soll-----*
                        saldo.SaldoJahrSoll = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Jahressaldo Haben", out iKontonummer))
                    {
                        //*------Jahressaldo_Haben------*
                        saldo.SaldoJahrHaben = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }

                    #region Monatssalden
                    /*-------Monat 01---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Soll", out iKontonummer))
                    {
                        saldo.Soll01 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Haben", out iKontonummer))
                    {
                        saldo.Haben01 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 02---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Soll", out iKontonummer))
                    {
                        saldo.Soll02 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Haben", out iKontonummer))
                    {
                        saldo.Haben02 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 03---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Soll", out iKontonummer))
                    {
                        saldo.Soll03 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Haben", out iKontonummer))
                    {
                        saldo.Haben03 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 04---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Soll", out iKontonummer))
                    {
                        saldo.Soll04 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Haben", out iKontonummer))
                    {
                        saldo.Haben04 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 05--------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Soll", out iKontonummer))
                    {
                        saldo.Soll05 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Haben", out iKontonummer))
                    {
                        saldo.Haben05 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 06--------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Soll", out iKontonummer))
                    {
                        saldo.Soll06 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Haben", out iKontonummer))
                    {
                        saldo.Haben06 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 07--------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Soll", out iKontonummer))
                    {
                        saldo.Soll07 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Haben", out iKontonummer))
                    {
                        saldo.Haben07 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 08---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Soll", out iKontonummer))
                    {
                        saldo.Soll08 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Haben", out iKontonummer))
                    {
                        saldo.Haben08 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 09---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Soll", out iKontonummer))
                    {
                        saldo.Soll09 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Haben", out iKontonummer))
                    {
                        saldo.Haben09 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 10---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Soll", out iKontonummer))
                    {
                        saldo.Soll10 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Haben", out iKontonummer))
                    {
                        saldo.Haben10 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 11---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Soll", out iKontonummer))
                    {
                        saldo.Soll11 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Haben", out iKontonummer))
                    {
                        saldo.Haben11 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 12---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Soll", out iKontonummer))
                    {
                        saldo.Soll12 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Haben", out iKontonummer))
                    {
                        saldo.Haben12 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    /*-------Monat 13---------*/
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Soll", out iKontonummer))
                    {
                        // Month 13 stays separate here, unlike in Buchungen_Saldenliste, and still
                        // counts in the totals that follow. JvkzSoll and JvkZHaben add months 1 to
                        // 14, and month 14 is never read in this method. JahrBewegung is their
                        // difference, and EndSaldo adds the opening balance: EbSaldo 100.00,
                        // debits 50.00 and credits 30.00 give JahrBewegung 20.00 and EndSaldo
                        // 120.00.
                        saldo.Soll13 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Haben", out iKontonummer))
                    {
                        saldo.Haben13 = Convert.ToDouble(s3[iKontonummer].Replace("\"", ""));
                    }
                    #endregion Monatssalden

                    #region Jahressaldo_Monatssalden
                    //*-----Jahresvektor Soll-----*
                    saldo.JvkzSoll = Math.Round(
                        saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 +
                         saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);

                    //*-----Jahresvektor Haben----*
                    saldo.JvkZHaben = Math.Round(
                        saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 +
                        saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);

                    //*-----Jahresbewegung------*
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    //*-------Endsaldo_Gesamt--------*
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    #endregion Jahressaldo_Monatssalden

                    #region Privaten_Sachkonten
                    // The list is chosen from AltKonto scaled by Multiplikator_Sachkonten, with
                    // the same strict bounds as in Konten. Below Neu_Skr_Von_Debitoren is a ledger
                    // account. Above Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren is a
                    // debtor. Everything else is a creditor. A non-numeric AltKonto throws into
                    // ErrorResult.
                    if ((Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        saldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    #endregion Privaten_Sachkonten

                    #region Privaten_Debitoren
                    else if ((Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten) > faktoren.Neu_Skr_Bis_Sachkonten && (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    #endregion Privaten_Debitoren

                    #region Privaten_Kreditoren
                    else
                    {
                        saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                    #endregion Privaten_Kreditoren

                    //*----Saldenvorträge verbuchen----*
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // Carry-forward posting: made only for a non-zero opening balance and only
                        // in posting mode 0. The Saldo is already in its list, so a skip below
                        // removes only the posting.
                        buchung = new Buchung();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // Dated at Wj_Beginn; WjMonat is the calendar month of that date, for
                        // example 1 when the fiscal year begins in the first month.
                        buchung.BELEGDATUM = faktoren.Wj_Beginn;     //Buchungsdatum = Wirtschaftsjahr von     
                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                        //Aufbereiten für die Entscheidung, welches Wirtschaftsjahr
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;

                        buchung.AltKonto = saldo.AltKonto;
                        bool Konto = false;
                        double d16;
                        if (double.TryParse(buchung.AltKonto, out d16))
                        {
                            Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            Konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // A skipped account still appears in the balance lists, because its Saldo
                        // was added before this check.
                        if (Konto == true)
                        {
                            continue;
                        }

                        buchung.BETRAG = saldo.EbSaldo;
                        // BELEGNR is the data row number z, so the fifth line after the header
                        // gets "5".
                        buchung.BELEGNR = z.ToString();
                        buchung.BUCHUNGSTEXT = "Saldovortrag";
                        buchung.KONTO = saldo.KONTO;
                        buchung.BUCHUNGSSL = "7";


                        // Here the counter account is chosen from the converted KONTO without any
                        // multiplier, while the list above used the scaled AltKonto. The same
                        // bounds select Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred
                        // together with the type letter.
                        if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)                                                                           //Sachkonten
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            buchung.TypKonto = "S";
                        }

                        else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)      //Debitoren
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            buchung.TypKonto = "D";
                        }

                        else                                                                                                            //Kreditoren
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchung.TypKonto = "K";
                        }

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult receives the exception and row number z. "OK" goes on with the
                    // next line; otherwise the method returns without sorting, keeping the
                    // balances and postings already added.
                    string result = saldo.ErrorResult(ex, z);

                    if (result.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            //*----------Sortierung der Saldenlistensachkonten--------------*
            lst_Saldenliste.Clear();

            // The balance lists are re-sorted by numeric KONTO, which replaces the lists held by
            // thirdPartyProvidersImport. Every KONTO must convert to Int64, otherwise the
            // exception leaves this method.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

    }

}
