/*
 * Reads one third-party accounting export, described by an index.xml file and semicolon-separated
 * CSV files, into the converter's import lists. CanConvert recognises a folder by its file names,
 * MandantenstammAusWirtschaftsjahr derives one client record per fiscal year folder from the
 * folder name, index.xml and konto.csv, and DatenEinlesen drives the conversion itself.
 * DatenEinlesen first locates the files, then lets DatenfelderErmitteln map column names to
 * positions and set faktoren.GdpduVersion, and then calls the account, posting, balance, open item
 * and asset readers in that order. State is shared through thirdPartyProvidersImport, through
 * faktoren, and through the instance field Dict_Beschriftungen, which Konten fills with labels for
 * the balance and open item readers. Most readers handle a failing line with a dialog whose answer
 * either skips the line or ends that reader.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Apart from encoding, cbx_Aufbereitung_Enabled, Automatically and Buchungskreisverwaltung,
    /// the properties in the region below have fixed getters. The answers the caller receives about
    /// offered areas and prefix options therefore never depend on the data being read.
    /// </summary>
    public class Addison : IThirdPartyProvider //T-9555
    {
        #region IThirdPartyProvider members

        /// <summary>
        /// Fixed value, not derived from the export. Postings of the newer export layout are later
        /// handed to Buchungen_Einzeln_BSL4, whose name carries the same tag.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "BSL 4";
            }
        }
        /// <summary>
        /// Export files are read as Windows-1252 unless the caller sets another encoding.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);//TFS 15303
        /// <summary>
        /// Labels per new account number, filled by Konten and read by Saldenliste and
        /// OffenePosten. The instance is not reset between runs.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

     
        public bool cbx_Aufbereitung_Enabled { get; set; } = true; //TFS 15962

        public bool Automatically { get; set; }

     

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung
        {
            get { return true; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// All _Enabled and _Checked pairs in this block return true, except chk_Mandant_Enabled
        /// further down. What is actually read is decided by the Chk_* flags on Faktoren that
        /// DatenEinlesen tests, not by these getters.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return true; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return true; }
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
        /// This is the only _Enabled getter here that returns false. Its _Checked partner still
        /// returns true.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get { return false; }//TfS0034366
        }

        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        public bool chk_OpListen_Enabled
        {
            get { return true; }
        }

        public bool chk_OpListen_Checked
        {
            get { return true; }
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
            get { return true; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Fixed true. Whether document links and the Dokumente folder are processed during reading
        /// is decided by faktoren.Dokumente_Aufbereiten, which DatenEinlesen and both posting
        /// readers test, not by this getter.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return true; }
        }

        public bool FreieFelder
        {
            get { return false; }
        }

        /// <summary>
        /// Fixed false. Konten rebuilds kontenrahmen_Alt.dictSkipkonten on every run from the
        /// collective account column, independent of this value.
        /// </summary>
        public bool skipKonten_Standard
        {
            get { return false; }
        }

        /// <summary>
        /// Every prefix switch in this block reports false, and both prefix values below report 0,
        /// so this provider offers no account number prefix.
        /// </summary>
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

        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }

        /// <summary>
        /// object.ToString is not overridden in this class, so this is the full type name including
        /// the namespace. The callers in this file keep only the text after the last dot by using
        /// Split('.').Last().
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }

        /// <summary>
        /// Only file names matter. Each entry becomes a FileInfo and its Name is compared in lower
        /// case, so directories, extra files and case differences such as KONTO.CSV do not stop
        /// detection. An empty or malformed entry makes the FileInfo constructor throw, and nothing
        /// here catches it.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // A directory is accepted when konto.csv, buchung.csv and svliste.csv are all present,
            // or when anl.csv and anlbuch.csv are present without them. index.xml does not change
            // the result.
            string _konto = "konto.csv";
            // All names are written in lower case because each file name is lowered before the
            // Equals comparisons below.
            string _buchung = "buchung.csv";
            string _svliste = "svliste.csv";
            string _index = "index.xml";
            string _anl = "anl.csv";
            string _anlbuch = "anlbuch.csv";

            // Flags are only ever set, never cleared, so a file counts once it appears anywhere in
            // the list. Duplicate entries have no further effect.
            bool isKonto = false;
            bool isBuchung = false;
            bool isSvListe = false;
            bool isIndex = false;
            bool isAnl = false;
            bool isAnlBuch = false;


            foreach (var dir in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(dir);

                if (fi.Name.ToLower().Equals(_buchung))
                    isBuchung = true;
                if (fi.Name.ToLower().Equals(_konto))
                    isKonto = true;
                if (fi.Name.ToLower().Equals(_svliste))
                    isSvListe = true;
                if (fi.Name.ToLower().Equals(_index))
                    isIndex = true;
                if (fi.Name.ToLower().Equals(_anl))
                    isAnl = true;
                if (fi.Name.ToLower().Equals(_anlbuch))
                    isAnlBuch = true;

            }

            if (isBuchung && isKonto && isSvListe && isIndex)
                return isBuchung && isKonto && isSvListe;

            // An asset-only export counts as convertible even without ledger files.
            if (isAnl && isAnlBuch)
            {
                // These locals are set only to make the next expression true, and nothing reads
                // them afterwards. Example: a folder with anl.csv and anlbuch.csv but no konto.csv
                // returns true here.
                isBuchung = true;
                isKonto = true;
                isSvListe = true;
                return isBuchung && isKonto && isSvListe;
            }

            // Example: konto.csv and buchung.csv without svliste.csv and without the asset pair
            // give false.
            return isBuchung && isKonto && isSvListe;

        }
        /// <summary>
        /// Provider names shown for this converter. SetControls compares against them
        /// case-sensitively.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A fresh list is built on every call, so a caller may change the returned list
            // without affecting later calls or SetControls.
            List<string> result = new List<string>
             {
                 "ADDISON",

             };

            return result;
        }

        /// <summary>
        /// Returns true only for an exact, case-sensitive match with an entry of EmbeddedProvider.
        /// The upper-case entry gives true, while the same name in mixed case, or null, gives
        /// false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            List<string> vorhanden = EmbeddedProvider();

            foreach (string name in vorhanden)
            {
                if (name == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Builds the client records for one fiscal year folder. The list holds at most one record.
        /// A single record with an empty Mandantennummer signals a failed check or several years,
        /// and a filled record signals success. An empty list results when the manual check fails
        /// without an OK answer, or when no unique year file is found.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse serves only the manual folder check and the error answer read after a failed
            // check.
            Analyse _analyse = new Analyse();
            List<Mandantenstamm> mandantenList = new List<Mandantenstamm>();
            System.IO.FileInfo fi;
            // This first record carries only the check result. In the single-year path it is
            // replaced inside the loop below. The failure paths return it with an empty client
            // number.
            Mandantenstamm mandant_Stamm = new Mandantenstamm();

            // Holds column positions of buchung.csv by field name and is used only to set
            // GdpduVersion on the record. It is cleared for each year folder.
            Dictionary<string, int> myDic_Anbieter_Buchungen = new Dictionary<string, int>();

            // Manual detection validates the folder first. Automatic detection assumes success.
            if (ErkennungArt == "manuell")
            {
                // The outcome is read from mandant_Stamm.Result afterwards, so this check reports
                // through the record it is given rather than through a return value.
                _analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant_Stamm);
            }
            else
            {
                // With any ErkennungArt other than exactly "manuell", the folder is accepted
                // without a check.
                mandant_Stamm.Result = true;
            }

            if (!mandant_Stamm.Result)
            {
                // The answer of ErrorResult is compared as text. Only "OK" returns a record with
                // an empty client number. Any other answer falls through to the final return with
                // an empty list.
                string result = _analyse.ErrorResult(ProviderName).ToString();
                if (result == "OK")
                {
                    mandant_Stamm.Mandantennummer = string.Empty; //TFS 14030
                    mandantenList.Add(mandant_Stamm);
                    return mandantenList;
                }
            }
            else
            {
                #region Gefunden

                // The search below covers all subfolders of PathZeitraum. ToLower on the constant
                // changes nothing, and the Windows file system matches the pattern regardless of
                // case.
                List<string> pfad_Buchung = new List<string>();
                // More than one buchung.csv means several years in one folder. This is reported
                // and an entry with empty client number is returned.
                pfad_Buchung = Directory.EnumerateFiles(PathZeitraum, "buchung.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // Example: a folder holding two fiscal years gives two buchung.csv files. Count is
                // then 2, and the year-count message receives 2 and the bare class name.
                if (pfad_Buchung.Count > 1)
                {
                    string myResult;
                    myResult = mandant_Stamm.Error_AnzahlJahre_Result(pfad_Buchung.Count, this.NameDerKlasse.Split('.').Last()).ToString();

                    pfad_Buchung.Clear();
                    mandant_Stamm.Mandantennummer = string.Empty;
                    mandant_Stamm.Result = false;
                    mandantenList.Add(mandant_Stamm);
                    return mandantenList;
                }


                if (pfad_Buchung.Count == 0)
                {
                    // Asset-only exports fall back to anl.csv for locating the year folder.
                    pfad_Buchung = Directory.EnumerateFiles(PathZeitraum, "anl.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                }

                // Zero or several matches after the fallback leave this block unentered, and the
                // method returns an empty list. Example: an asset-only export with anl.csv in two
                // year folders gives Count 2 here.
                if (pfad_Buchung.Count == 1)
                {
                    // The loop body runs exactly once, because Count is 1 at this point.
                    foreach (string DateiNamePfad in pfad_Buchung)
                    {
                        #region Mandant - Stammdaten 

                        // A fresh record replaces the check-result record, so only values set
                        // below reach the returned list.
                        mandant_Stamm = new Mandantenstamm();
                        myDic_Anbieter_Buchungen.Clear();

                        // index.xml is expected three levels above the located file.
                        DirectoryInfo directory = new DirectoryInfo(DateiNamePfad);
                        // Example: for root\a\b\buchung.csv the first Parent is b, then a, then
                        // root, and index.xml is then looked for directly in root.
                        directory = directory.Parent;
                        directory = directory.Parent;
                        directory = directory.Parent;

                        string VerzeichnisindexPath = string.Empty;
                        // If the folder three levels up does not exist, the path stays empty and
                        // Directory.EnumerateFiles throws on the empty path. Each of the two try
                        // blocks below then shows its dialog, and the record gets no name, place
                        // or GdpduVersion.
                        if (directory.Exists)
                        {
                            VerzeichnisindexPath = directory.FullName;
                        }

                        try
                        {
                            // Only the top folder is searched, so at most one index.xml is read
                            // here.
                            foreach (var datei in System.IO.Directory.EnumerateFiles(VerzeichnisindexPath, "index.xml", System.IO.SearchOption.TopDirectoryOnly))
                            {
                                fi = new System.IO.FileInfo(datei);
                                string pathXML = fi.Directory.Name;
                                List<string> thirdPartyDataSupplier = new List<string>();
                                XmlDocument xDoc = new XmlDocument();
                                // XmlDocument.Load throws on malformed XML. The catch below then
                                // shows the message, and the record keeps no name or place.
                                xDoc.Load(fi.FullName);
                                // GetElementsByTagName finds every DataSupplier element at any
                                // depth below the root, in document order.
                                XmlNodeList nodeList = xDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                                for (int i = 0; i < nodeList.Count; i++)
                                {
                                    // Removing "/" also removes closing tags. Splitting at the
                                    // opening tags then yields name at index 1, location at 3 and
                                    // comment at 5.
                                    thirdPartyDataSupplier.Add(nodeList[i].InnerXml.Replace("/", ""));
                                }
                                //Name
                                for (int i = 0; i < thirdPartyDataSupplier.Count; i++)
                                {
                                    string[] separatingChars = { "<Name>", "<Location>", "<Comment>" };
                                    // Trace: the inner XML
                                    // <Name>X</Name><Location>Y</Location><Comment>Z</Comment>
                                    // loses its slashes, and splitting then gives "", X, "", Y,
                                    // "", Z, "". A DataSupplier with fewer of these elements makes
                                    // words[5] throw, which ends this loop in the catch below.
                                    string[] words = thirdPartyDataSupplier[i].Split(separatingChars, System.StringSplitOptions.None);

                                    // "&amp;" is written as "und" because the raw inner XML still
                                    // carries the escaped ampersand.
                                    string xmlName = words[1].Replace("&amp;", "und");
                                    string xmlOrt = words[3];
                                    string xmlKommentar = words[5];

                                    // With several DataSupplier elements, each one overwrites the
                                    // same three fields, so the last one wins. Name1 and
                                    // Kurzbezeichnung receive the same text.
                                    mandant_Stamm.Name1 = xmlName;
                                    mandant_Stamm.Kurzbezeichnung = xmlName;
                                    mandant_Stamm.Ort = xmlOrt;
                                }
                            }
                        }
                        catch (Exception _ex)
                        {
                            // Only an information box is shown. Processing of the year folder
                            // continues with the version section below.
                            MessageBox.Show(_ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        #endregion


                        #region TFS 16747

                        try
                        {
                            // The same index.xml is loaded a second time, whether or not the first
                            // pass failed.
                            foreach (var datei in System.IO.Directory.EnumerateFiles(VerzeichnisindexPath, "index.xml", System.IO.SearchOption.TopDirectoryOnly))
                            {
                                XmlDocument xDoc = new XmlDocument();
                                xDoc.Load(datei);
                                foreach (XmlNode node in xDoc.DocumentElement.SelectNodes("//Media//Table"))
                                {
                                    // For a Table without a URL child, SelectSingleNode returns
                                    // null and InnerText throws before ?? can apply. The catch
                                    // further below then ends the scan of this file. Any URL
                                    // containing buchung.csv qualifies.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchung.csv"))
                                    {
                                        // A missing VariableLength gives null here. The foreach
                                        // then throws, and the empty catch keeps the dictionary as
                                        // far as it was filled.
                                        XmlNode unitData = node.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            // m is the zero-based column index. A child without a
                                            // Name element is skipped before m grows, so it takes
                                            // no position. A duplicate name keeps its first index
                                            // but still advances m. Example: children Kontonummer,
                                            // an unnamed child, and Betrag give Kontonummer 0 and
                                            // Betrag 1.
                                            int m = 0;
                                            foreach (XmlNode fd in unitData.ChildNodes)
                                            {
                                                Datenfeld neuesFeld = new Datenfeld();
                                                try
                                                {
                                                    neuesFeld.Feld = fd.SelectSingleNode("Name").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }
                                                if (!myDic_Anbieter_Buchungen.ContainsKey(neuesFeld.Feld))
                                                {
                                                    myDic_Anbieter_Buchungen.Add(neuesFeld.Feld, m);
                                                }
                                                m = m + 1;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }

                                // Same version test as in DatenfelderErmitteln, stored on the
                                // client record for the selection dialog.
                                if (!myDic_Anbieter_Buchungen.ContainsKey("Betrag_Saldo_Soll_Haben"))
                                {
                                    mandant_Stamm.GdpduVersion = "alt";
                                }
                                else
                                {
                                    mandant_Stamm.GdpduVersion = "neu";
                                }

                            }
                        }
                        catch (Exception _ex)
                        {
                            // If reading the columns fails, GdpduVersion is left unset on the
                            // record.
                            MessageBox.Show(_ex.Message, "Mandantenstamm GDPdU Versionsermittlung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                       
                        #endregion


                        #region Verzeichnisdaten mit WJBeginn - Ende

                        try
                        {
                            // The folder name of the located file is used. For an asset-only
                            // export this is the folder of anl.csv.
                            fi = new System.IO.FileInfo(DateiNamePfad);
                            // The year folder name encodes the fiscal year as MMYYMMYY. For
                            // example "01200912" gives 01.01.2020 to 31.12.2009 + century, i.e.
                            // begin month 01, year 2020, end month 12, year 2009 prefixed "20".
                            string verzeichnisname = fi.Directory.Name;

                            // Trace: folder name 01191219 gives begin 01.01.2019, with day fixed
                            // at 01, month 01 and year "20" plus "19". It also gives end month 12
                            // and end year 2019. Names shorter than eight characters make
                            // Substring throw, and the catch below shows the message.
                            mandant_Stamm.WjBeginnTag = "01";
                            mandant_Stamm.WjBeginnMonat = verzeichnisname.Substring(0, 2);
                            mandant_Stamm.WjBeginnJahr = "20" + verzeichnisname.Substring(2, 2);
                            // Jahr is the beginning year. Example: folder 07190620 describes July
                            // 2019 to June 2020 and is filed as 2019.
                            mandant_Stamm.Jahr = mandant_Stamm.WjBeginnJahr;
                            mandant_Stamm.WjBeginn = (mandant_Stamm.WjBeginnTag + "." + mandant_Stamm.WjBeginnMonat + "." + mandant_Stamm.WjBeginnJahr);

                            mandant_Stamm.WjEndeMonat = verzeichnisname.Substring(4, 2);
                            mandant_Stamm.WjEndeJahr = "20" + verzeichnisname.Substring(6, 2);
                            // The end day is the last day of the end month, e.g. 29 for February
                            // 2024.
                            mandant_Stamm.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandant_Stamm.WjEndeJahr), Convert.ToInt32(mandant_Stamm.WjEndeMonat)).ToString();
                            // Trace: end month 02 and end year 2024 give DaysInMonth 29, so WjEnde
                            // is 29.02.2024. A month outside 1 to 12 makes DaysInMonth throw into
                            // the catch below.
                            mandant_Stamm.WjEnde = (mandant_Stamm.WjEndeTag + "." + mandant_Stamm.WjEndeMonat + "." + mandant_Stamm.WjEndeJahr);

                            // Result is set only after both dates were built. A failure above also
                            // skips PathOriginalFibu and Provider.
                            mandant_Stamm.Result = true;

                            mandant_Stamm.PathOriginalFibu = fi.DirectoryName;
                            mandant_Stamm.Provider = this.NameDerKlasse.Split('.').Last();
                        }
                        catch (Exception _ex)
                        {
                            MessageBox.Show(_ex.Message, "Hinweis Wirtschaftsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }


                        #endregion

                        #region SkrParameteresetzen

                        try
                        {
                            // The three int lists collect lengths of account numbers whose type is
                            // not "s": all of them, those typed "k", and all other types.
                            List<string> pfad_Konto = new List<string>();
                            List<string> originalKonten = new List<string>();
                            List<int> laengen = new List<int>();
                            List<int> laengenPersonenkDeb = new List<int>();
                            List<int> laengenPersonenkKred = new List<int>();
                            // konto.csv is searched across all of PathZeitraum. Only the first
                            // match is read, whichever year folder it lies in.
                            pfad_Konto = Directory.EnumerateFiles(PathZeitraum, "konto.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                            if (pfad_Konto.Count > 0)
                            {
                                // These positions are fixed and do not come from index.xml. Column
                                // 0 is taken as the account number, column 1 as the type and
                                // column 2 as the label.
                                int pos1 = 2;
                                int pos2 = 0;
                                string skrSvSach = string.Empty;
                                string skrSvDebi = string.Empty;
                                string skrVerrechnungKonto = string.Empty;
                                string skrStdUmsatzDebitoren = string.Empty;
                                string skrStdUmsatzKreditoren = string.Empty;
                                string skrPersonenEinzel = string.Empty;
                                string skrSachEinzel = string.Empty;

                                // Lines are later split on every semicolon, and quotes are removed
                                // only afterwards. Quoting therefore does not protect a semicolon
                                // inside a label, which would shift that line's columns.
                                originalKonten = System.IO.File.ReadAllLines(pfad_Konto[0], encoding).ToList();

                                #region SKR-Parameter vorbereiten

                                // Each search takes the first general ledger account ("s") whose
                                // label starts with the given text. The number is normalised
                                // through Int64, so leading zeros drop. A missing label leaves
                                // that parameter empty.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    // The single & evaluates both operands, so the label column is
                                    // read even for rows that are not "s". A row with fewer than
                                    // three fields therefore throws, and the empty catch further
                                    // below skips all remaining parameter and length detection.
                                    // Example: "1200";"s";"Bank Girokonto" matches and yields
                                    // 1200.
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        skrSvSach = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        // Convert.ToInt64 throws on a non-numeric number column,
                                        // which leaves all later parameters empty via the catch.
                                        // It also drops leading zeros, e.g. 01200 becomes 1200.
                                        skrSvSach = Convert.ToString(Convert.ToInt64(skrSvSach));
                                        break;
                                    }
                                }
                                // Same search for the label prefix "forderungen aus l.u.l."; its
                                // result is the second value passed to SkrParameter.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                                    {
                                        skrSvDebi = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        skrSvDebi = Convert.ToString(Convert.ToInt64(skrSvDebi));
                                        break;
                                    }
                                }
                                // Same search for the prefix "geldtransit"; its result is the
                                // third value passed to SkrParameter.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        skrVerrechnungKonto = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        skrVerrechnungKonto = Convert.ToString(Convert.ToInt64(skrVerrechnungKonto));
                                        break;
                                    }
                                }
                                // Same search for the prefix "kasse"; its result is the fourth
                                // value passed to SkrParameter.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        skrStdUmsatzDebitoren = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        skrStdUmsatzDebitoren = Convert.ToString(Convert.ToInt64(skrStdUmsatzDebitoren));
                                        break;
                                    }
                                }
                                // Same search for the prefix "edv"; its result is the fifth value
                                // passed to SkrParameter.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        skrStdUmsatzKreditoren = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        skrStdUmsatzKreditoren = Convert.ToString(Convert.ToInt64(skrStdUmsatzKreditoren));
                                        break;
                                    }
                                }
                                // Same search for "saldenvorträge sachkonten". The umlaut in this
                                // prefix matches only when encoding decodes the file correctly.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                                    {
                                        skrSachEinzel = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        skrSachEinzel = Convert.ToString(Convert.ToInt64(skrSachEinzel));
                                        break;
                                    }
                                }
                                // Same search for "verbindlichkeiten aus lieferungen und
                                // leistungen". Its result is passed last, after the
                                // "saldenvorträge sachkonten" result, although it is declared
                                // before it.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                        originalKonten[i1].Split(';').ElementAt(pos1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                    {
                                        skrPersonenEinzel = originalKonten[i1].Split(';').ElementAt(pos2).Replace("\"", string.Empty);
                                        skrPersonenEinzel = Convert.ToString(Convert.ToInt64(skrPersonenEinzel));
                                      break;
                                    }
                                }


                                // The values follow the label prefixes bank, forderungen aus
                                // l.u.l., geldtransit, kasse, edv, saldenvorträge sachkonten and
                                // verbindlichkeiten aus lieferungen und leistungen. A prefix not
                                // found is passed as an empty string.
                                mandant_Stamm.SkrParameter(mandant_Stamm, skrSvSach, skrSvDebi, skrVerrechnungKonto, skrStdUmsatzDebitoren, skrStdUmsatzKreditoren, skrSachEinzel, skrPersonenEinzel); //TFS16202


                                #endregion

                                // Set only when konto.csv was found and none of the label searches
                                // above threw.
                                mandant_Stamm.Art_Laenge_Sachkonten = "ermittelt";
                            }

                            //Debit Kredit ermitteln - TFS 16202
                            if (originalKonten.Count > 0)
                            {
                                // Lengths of all non-"s" accounts are collected after numeric
                                // normalisation. "k" rows count as creditors, every other type as
                                // debtors.
                                for (int i1 = 0; i1 < originalKonten.Count; i1++)
                                {
                                    // The type column is compared in lower case after quotes are
                                    // removed, so "S" and "s" both count as general ledger and are
                                    // left out of the length lists. Without konto.csv the list is
                                    // empty and all three length lists stay empty.
                                    if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() != "s")
                                    {
                                        string kto = originalKonten[i1].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double ztest;
                                        // Example: "0010001" parses to 10001, so its length counts
                                        // as 5, not 7. A value that does not parse keeps its raw
                                        // length.
                                        if (double.TryParse(kto, out ztest))
                                        {
                                            kto = ztest.ToString();
                                        }

                                        // Only "k", in any case, counts as a creditor length. "d"
                                        // and every other type that is not "s" count as a debtor
                                        // length.
                                        if (originalKonten[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("k"))
                                        {
                                            laengenPersonenkKred.Add(kto.Length);
                                        }
                                        else
                                        {
                                            laengenPersonenkDeb.Add(kto.Length);
                                        }
                                        laengen.Add(kto.Length);
                                    }
                                }
                            }

                            // Personen_Laengen may clear Result. The record is then returned at
                            // once with an empty client number.
                            mandant_Stamm.Personen_Laengen(mandant_Stamm, laengenPersonenkKred, laengenPersonenkDeb, laengen);
                            if (!mandant_Stamm.Result)
                            {
                                mandant_Stamm.Mandantennummer = string.Empty;
                                mandantenList.Add(mandant_Stamm);
                                return mandantenList;
                            }

                            // LaengePersonenkonten is read after Personen_Laengen. A length found
                            // there marks the personal account length as detected.
                            if (!string.IsNullOrEmpty(mandant_Stamm.LaengePersonenkonten))
                            {
                                mandant_Stamm.Art_Laenge_Personenkonten = "ermittelt";
                            }

                            laengen.Clear();
                            originalKonten.Clear();
                            pfad_Konto.Clear();
                        }
                        catch (Exception)
                        {
                        }

                        #endregion


                        #region gespeicherte Einstellungen laden
                        // Saved settings from a prior run are applied last, so they override
                        // detected values.
                        pfad_Buchung = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                        // The pfad_Buchung list is reused for dtb_mandant2.csv matches anywhere
                        // under PathZeitraum. MandantenstammGespeichert receives all of them.
                        if (pfad_Buchung.Count > 0)
                        {
                            mandant_Stamm.MandantenstammGespeichert(mandant_Stamm, pfad_Buchung);
                        }
                        #endregion


                        // The record is added even when the SKR and length section ended in its
                        // empty catch. Values from that section may then be missing.
                        mandantenList.Add(mandant_Stamm);
                    }
                }

                #endregion
            }

            // This return is reached with an empty list when the manual check failed without "OK",
            // or when no single buchung.csv or anl.csv was found.
            return mandantenList;
        }

        /// <summary>
        /// Entry point for the conversion. One directory walk collects file paths and raw asset
        /// lines. The readers are then called in a fixed order, and each of them writes into
        /// thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // A new dictionary is created for each run. Saldenliste sums end balances into it per
            // key, so no totals carry over from an earlier run.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            System.IO.FileInfo fi;
            List<string> Liste_Inventarstamm = new List<string>(); //Inventarstamm
            List<string> Liste_Inventar_Bewegung = new List<string>(); //Inventar Bewegung
            // An empty path means the file was not found or its area is not selected. The matching
            // reader is then not called.
            string pathKonto = "";
            string pathBuchung = "";
            string pathSaldenliste = "";
            string pathOpListe = "";
            // Only the last match of each file name in the import tree is used.
            foreach (var export_Datei in System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                fi = new System.IO.FileInfo(export_Datei);

                string _myDateiname = fi.Name.ToLower();

                // konto.csv is read when any of the three account areas is selected. Konten itself
                // does not check which of them was chosen.
                if (_myDateiname.Equals("konto.csv"))
                {
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathKonto = fi.FullName;
                    }
                }
                else if (_myDateiname.Equals("buchung.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchung = fi.FullName;
                        //14263
                        if (faktoren.Dokumente_Aufbereiten)
                        {
                            // This check is made for each buchung.csv found, so Belege_Ermitteln
                            // can run more than once when several exist, while pathBuchung keeps
                            // only the last one.
                            if (System.IO.Directory.Exists(System.IO.Path.Combine(fi.DirectoryName, "Dokumente")))
                            {
                                // Documents are collected only when a Dokumente folder sits next
                                // to buchung.csv.
                                thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                            }
                        }
                    }
                }
                else if (_myDateiname.Contains("svliste.csv"))
                {
                    // Unlike the other names, svliste.csv is matched with Contains. Any file whose
                    // lower-case name contains that text is taken as the balance list too.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        pathSaldenliste = fi.FullName;
                    }
                }
                else if (_myDateiname.Equals("op.csv"))
                {
                    // op.csv must match exactly, and its selection flag is Chk_OpListen.
                    if (faktoren.Chk_OpListen)
                    {
                        pathOpListe = fi.FullName;
                    }
                }
                else if (_myDateiname.Equals("anlbuch.csv"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        // Lines of every anlbuch.csv found are appended to the same list, in the
                        // order the files are enumerated.
                        string path = fi.FullName;
                        try
                        {
                            string file = string.Empty;
                            #region Inventarbewegung holen
                            // CRLF is parked as a marker so stray CR characters inside fields can
                            // be removed. Then real line breaks are restored. Lines stay split
                            // only at CRLF.
                            file = System.IO.File.ReadAllText(path, encoding).Replace("\r\n", "NewLine");
                            #endregion
                            #region alle CR entfernen und NewLine wieder in Zeilenumbruch umwandeln
                            // Trace: a;b CRLF c CR d CRLF becomes a;bNewLinecdNewLine and then a;b
                            // CRLF cd CRLF. This splits into a;b, cd and an empty last entry,
                            // which the asset loops leave out. A lone LF is left untouched.
                            file = file.Replace("\r", string.Empty);
                            file = file.Replace("NewLine", "\r\n");
                            #endregion
                            #region Inventarbewegung in temporäre Liste geben
                            string[] eintraegeStamm = new string[] { "\r\n" };
                            foreach (string zeile in file.Split(eintraegeStamm, StringSplitOptions.None))
                            {
                                Liste_Inventar_Bewegung.Add(zeile);
                            }
                            #endregion
                        }
                        catch (Exception _ex)
                        {
                            // ReadAllText fails before any line is added, so after this dialog the
                            // list holds nothing from this file.
                            MessageBox.Show(_ex.Message, "Hinweis Import Inventarbewegung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if (_myDateiname.Equals("anl.csv") && faktoren.Chk_Anlagenbuchhaltung)        //1. Inventar-Stamm holen
                {
                    // This else-if combines name and flag, so anl.csv is ignored entirely when
                    // asset accounting is not selected.
                    string path = fi.FullName;
                    try
                    {
                        string file = string.Empty;
                        #region Inventarstamm holen
                        file = System.IO.File.ReadAllText(path, encoding).Replace("\r\n", "NewLine");
                        #endregion
                        #region alle CR entfernen und NewLine wieder in Zeilenumbruch umwandeln
                        file = file.Replace("\r", string.Empty);
                        file = file.Replace("NewLine", "\r\n");
                        #endregion
                        #region Inventarstamm in temporäre Liste geben
                        string[] eintraegeStamm = new string[] { "\r\n" };
                        foreach (string zeile in file.Split(eintraegeStamm, StringSplitOptions.None))
                        {
                            Liste_Inventarstamm.Add(zeile);
                        }
                        #endregion
                    }
                    catch (Exception _ex)
                    {
                        MessageBox.Show(_ex.Message, "Hinweis Import Inventarstamm", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }

            // Must run before every reader below: the column dictionaries and the GdpduVersion
            // used by Buchungen are filled here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(pathKonto))
            {
                // Konten must run before Saldenliste and OffenePosten because it fills
                // Dict_Beschriftungen, which those methods use for account labels.
                Konten(pathKonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Aufbereitung_Buchungssatz 0 imports the real postings. Any other value builds
            // postings from the balance list instead.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                #region Buchungssaetze

                // The posting reader runs only when buchung.csv was found and Chk_Buchungen is
                // set.
                if (!string.IsNullOrEmpty(pathBuchung))
                {

                    List<string> _nonameString = new List<string>();

                    // The file is read completely once only to count its lines, and the count
                    // includes header and empty lines. Example: 400001 lines choose
                    // Buchungen_Zeilenweise, and 400000 lines choose Buchungen.
                    _nonameString = System.IO.File.ReadAllLines(pathBuchung, encoding).ToList();

                    //TFS16000
                    if (_nonameString.Count > 400000)
                    {
                        _nonameString.Clear();
                        Buchungen_Zeilenweise(pathBuchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    }
                    else
                    {
                        _nonameString.Clear();
                        Buchungen(pathBuchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    }
                }
                #endregion
            }
            else
            {
                #region Buchungssaetze entstehen aus Saldenliste

                if (!string.IsNullOrEmpty(pathSaldenliste))
                {
                    // In this mode svliste.csv is read twice: here to build postings, and again by
                    // Saldenliste below.
                    Buchungen_Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                #endregion
            }

            // Runs in both posting modes whenever a balance list was found and selected.
            if (!string.IsNullOrEmpty(pathSaldenliste))
            {
                Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(pathOpListe))
            {
                OffenePosten(pathOpListe, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // All five steps read the same anl.csv lines. Only the disposal step also needs
            // anlbuch.csv to look up the disposal date.
            if (faktoren.Chk_Anlagenbuchhaltung)
            {
                // With no anl.csv read, Liste_Inventarstamm is empty, Count - 1 is -1, and every
                // asset loop runs zero times.
                AnlagenbuchhaltungStamm(Liste_Inventarstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAfa(Liste_Inventarstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungZugang(Liste_Inventarstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAbgang(Liste_Inventarstamm, Liste_Inventar_Bewegung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungSumme(Liste_Inventarstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);



            }
        }



        #endregion

        #region private Memberfunktionen

        /// <summary>
        /// Datenfelder per Metadaten ermitteln
        /// Konto
        /// Buchung
        /// Offene Posten
        /// Saldenliste
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren"></param>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All four dictionaries are replaced on every call, so positions never mix between
            // imports. They stay empty if no buchung.csv or no index.xml is found.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string index = "index.xml";

            List<string> pfad_Buchung = new List<string>();
            // Field positions come from index.xml, which is searched three directory levels above
            // the first buchung.csv found.
            pfad_Buchung = Directory.EnumerateFiles(faktoren.Path_Import, "buchung.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            // Without any buchung.csv nothing else happens. The dictionaries stay empty and
            // faktoren.GdpduVersion is not touched. Konten, Saldenliste and OffenePosten then skip
            // every line because their Kontonummer lookup fails. The asset readers are not
            // affected, since they use fixed columns.
            if (pfad_Buchung.Count > 0)
            {
                // Only the first match is used. With several buchung.csv files in different year
                // folders, that folder's index.xml decides the columns for every file read.
                System.IO.DirectoryInfo yourDirectory = new System.IO.DirectoryInfo(pfad_Buchung.First());
                yourDirectory = yourDirectory.Parent;
                yourDirectory = yourDirectory.Parent;
                yourDirectory = yourDirectory.Parent;
                if (System.IO.File.Exists(Path.Combine(yourDirectory.FullName, index)))
                {
                    XmlDocument xDoc = new XmlDocument();
                    try
                    {
                        xDoc.Load(Path.Combine(yourDirectory.FullName, index));

                        XmlNode unitData;
                        // Each Table is tested against all four file names independently, so one
                        // Table could fill more than one dictionary. The URL test is a lower-case
                        // Contains.
                        foreach (XmlNode node in xDoc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // Each column's position is its index among the VariableLength
                            // children. Names already present keep their first position.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("konto.csv"))
                            {
                                // A missing VariableLength makes the foreach throw. The continue
                                // in its catch then moves to the next Table and skips the buchung,
                                // op and svliste tests for this one.
                                unitData = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int m = 0;
                                    foreach (XmlNode fd in unitData.ChildNodes)
                                    {
                                        Datenfeld neuesFeld = new Datenfeld();
                                        try
                                        {
                                            // A field without a Name child is skipped before m
                                            // grows, so positions count only named fields.
                                            neuesFeld.Feld = fd.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(neuesFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(neuesFeld.Feld, m);
                                        }
                                        m = m + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Same position rule as for konto.csv: the n-th named VariableLength
                            // child gets index n - 1. Example: children Kontonummer,
                            // Gegenkontonummer and Betrag map to 0, 1 and 2.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchung.csv"))
                            {
                                unitData = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int m = 0;
                                    foreach (XmlNode fd in unitData.ChildNodes)
                                    {
                                        Datenfeld neuesFeld = new Datenfeld();
                                        try
                                        {
                                            neuesFeld.Feld = fd.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(neuesFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(neuesFeld.Feld, m);
                                        }
                                        m = m + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // The test matches any URL whose lower-case text contains op.csv.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("op.csv"))
                            {
                                unitData = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int m = 0;
                                    foreach (XmlNode fd in unitData.ChildNodes)
                                    {
                                        Datenfeld neuesFeld = new Datenfeld();
                                        try
                                        {
                                            neuesFeld.Feld = fd.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(neuesFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(neuesFeld.Feld, m);
                                        }
                                        m = m + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            // For svliste.csv a failing VariableLength falls into an empty catch.
                            // Because this is the last test for the Table, that has the same
                            // effect as the continue used above.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("svliste.csv"))
                            {
                                unitData = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int m = 0;
                                    foreach (XmlNode fd in unitData.ChildNodes)
                                    {
                                        Datenfeld neuesFeld = new Datenfeld();
                                        try
                                        {
                                            neuesFeld.Feld = fd.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(neuesFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(neuesFeld.Feld, m);
                                        }
                                        m = m + 1;
                                    }
                                }
                                catch (Exception)
                                {

                                }
                            }
                        }

                        // The presence of Betrag_Saldo_Soll_Haben marks the newer export layout.
                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey("Betrag_Saldo_Soll_Haben"))
                        {
                            // Only the buchung.csv columns decide the version. The konto, op and
                            // svliste layouts are not checked for it.
                            faktoren.GdpduVersion = "alt";
                        }
                        else
                        {
                            faktoren.GdpduVersion = "neu";
                        }
                      


                    }
                    catch (Exception ex)
                    {

                        // The error is only reported. The dictionaries may stay empty, so later
                        // readers skip every line.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                                        "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);

                    }
                }
                else
                {
                    // Without index.xml the dictionaries stay empty and GdpduVersion keeps
                    // whatever value faktoren already had.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                pfad_Buchung.Clear();
            }
        }

        /// <summary>
        /// Einlesen der Kontenexportdaten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) //TfS0034524
        {
            // The skip list is rebuilt per run and filled below with the collective account
            // numbers of personal accounts.
            kontenrahmen_Alt.dictSkipkonten = new SortedDictionary<string, int>();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // Like the posting readers, this loop counts lines in myZeile for the error
            // dialogs.
            var originalKonten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // myZeile counts every row handed over by PrepareData, including rows left by
            // continue. The number in the error dialog is therefore the row's position in that
            // list.
            int myZeile = 0;
            foreach (var zeile in originalKonten)
            {
                myZeile++;
                int pos = 0;
                // One set of objects is built per row. sach1 is filled first, and personal rows
                // copy its number and labels into person1. uh1 is kept only for general ledger
                // rows that carry a sub-account.
                Sachkonto sach1 = new Sachkonto();
                Unterkonto uh1 = new Unterkonto();
                Personenkonto person1 = new Personenkonto();

                try
                {
                    #region gemeinsame Werte

                    // All accounts are dated at the fiscal year beginning, not by any date from
                    // the file.
                    sach1.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sach1.MANDANT = faktoren.Mandant_Nummer_Neu;


                    person1.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    person1.MANDANT = faktoren.Mandant_Nummer_Neu;


                    #endregion
                    // Without a Kontonummer column every row is skipped, and only the sorting at
                    // the end runs.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out pos))
                    {
                        sach1.AltKonto = zeile[pos].Replace("\"", "");
                        double test;
                        // Example: "00001200" becomes 1200 before conversion and before its length
                        // decides the account type below.
                        if (double.TryParse(sach1.AltKonto, out test))
                        {
                            sach1.AltKonto = test.ToString();
                        }
                        // A non-numeric result after conversion is dropped. It is listed as a hint
                        // only when no chart change is active.
                        sach1.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sach1.AltKonto, faktoren.KrWechselAktiv);
                        double test2;
                        if (!double.TryParse(sach1.KONTO, out test2))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sach1.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sach1);
                                continue;
                            }
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontokurzbezeichnung", out pos))
                    {
                        sach1.KURZBEZ = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontolangbezeichnung", out pos))
                    {
                        sach1.BEZEICHNUNG = zeile[pos].Replace("\"", "");
                    }

                    // A dot in the converted number marks a sub-account: "4400.1" books to 4400
                    // and registers sub-account 1. The labels move to the sub-account record.
                    string[] findeUnterkonto = sach1.KONTO.Split('.');
                    // Example: the conversion result 4400.1 splits into 4400 and 1. Only the first
                    // two parts are used, so 4400.1.2 also books to 4400 with sub-account 1.
                    if (findeUnterkonto.Length > 1)
                    {
                        sach1.KONTO = findeUnterkonto[0];
                        // Convert.ToInt64 of the new client number throws if that number is not
                        // numeric, which sends the row to the error dialog.
                        uh1.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, findeUnterkonto[1], sach1.BEZEICHNUNG, findeUnterkonto[0]);//TFS14177
                        // The labels are cleared after being handed to the sub-account. The main
                        // account therefore keeps empty labels, and if this is the first row for
                        // that number, Dict_Beschriftungen stores an empty label for it.
                        sach1.KURZBEZ = "";
                        sach1.BEZEICHNUNG = "";
                    }

                    thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontoart", out pos);
                    // Length of the old number decides general ledger versus personal account. For
                    // example, with length setting 4, "1200" is general ledger and "10001"
                    // personal.
                    if (Convert.ToInt64(sach1.AltKonto.Length) <= faktoren.Alt_Skr_Laenge_Sachkonten) //TFS16202
                    {
                        #region Sachkonto
                        // The length test uses the normalised old number, so leading zeros in the
                        // file cannot make a general ledger account look like a personal one.
                        sach1.TypKonto = "S";
                        double test1;
                        if (double.TryParse(sach1.KONTO, out test1))
                        {
                            sach1.Sachkonto_Nummern_Erweitern(sach1, faktoren);
                        }
                        // General ledger accounts are collected in file order and sorted only at
                        // the end.
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sach1);
                        // A sub-account record is kept only when SATZARTUKTO equals "UK". In the
                        // personal branch uh1 is never added to any list.
                        if (uh1.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(uh1);
                        }
                        // The first label per new account number wins.
                        if (!Dict_Beschriftungen.ContainsKey(sach1.KONTO))
                        {
                            Dict_Beschriftungen.Add(sach1.KONTO, sach1.KURZBEZ);
                        }
                        #endregion
                    }
                    else
                    {
                        #region Personenkonto
                        person1.AltKonto = sach1.AltKonto;
                        person1.KONTO = sach1.KONTO;
                        double tt1;
                        if (double.TryParse(person1.KONTO, out tt1))
                        {
                            // Example: KONTO 10001 with multiplier 10 becomes 100010. A multiplier
                            // of 1 or less leaves the number unchanged.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                person1.KONTO = Convert.ToString(Convert.ToInt64(person1.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // A scaled personal account outside the debtor-to-creditor range asks
                            // the user. OK lists it as a hint and skips it. Cancel stops reading
                            // the accounts without the final sorting.
                            if (Convert.ToInt64(person1.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(person1.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (person1.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(person1);
                                    continue;
                                }
                                return;
                            }
                        }
                        // The labels are those read from Kontokurzbezeichnung and
                        // Kontolangbezeichnung above. For a dotted number they have already been
                        // emptied.
                        person1.KURZBEZ = sach1.KURZBEZ;
                        person1.BEZEICHNUNG = sach1.BEZEICHNUNG;
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Name", out pos))
                        {
                            // The Name column goes to BEZEICHNUNG2, not to BEZEICHNUNG.
                            person1.BEZEICHNUNG2 = zeile[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Strasse", out pos))
                        {
                            person1.STRASSE = zeile[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("PLZ", out pos))
                        {
                            person1.PLZ = zeile[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Ort", out pos))
                        {
                            person1.ORT = zeile[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Land_Kennzeichen", out pos))
                        {
                            person1.LAND = zeile[pos].Replace("\"", "");
                            // LAND always takes the value, but LandIsoCode takes it only with at
                            // least two characters. A one-letter code therefore leaves LandIsoCode
                            // unset.
                            if (zeile[pos].Replace("\"", "").Length >= 2)
                            {
                                person1.LandIsoCode = zeile[pos].Replace("\"", "");
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Land_Name", out pos))
                        {
                            person1.Landname = zeile[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Verdichtung_Nummer", out pos)) //TfS0034524
                        {
                            person1.VERDICHTKONTO = zeile[pos].Replace("\"", "");
                            // Collective accounts are added to the skip list so postings on them
                            // are ignored later.
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(person1.VERDICHTKONTO))
                            {
                                // The raw value from the file is registered here, before the
                                // conversion below replaces VERDICHTKONTO. SkipKonto_Check in the
                                // posting readers receives the normalised old account number.
                                kontenrahmen_Alt.dictSkipkonten.Add(person1.VERDICHTKONTO, 0);
                            }
                        }

                        // Example: a converted collective account 1400.2 keeps only 1400.
                        person1.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(person1.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        string[] vU = person1.VERDICHTKONTO.Split('.');
                        if (vU.Length > 1)
                        {
                            person1.VERDICHTKONTO = vU[0];
                        }


                        if (!string.IsNullOrEmpty(person1.VERDICHTKONTO))
                        {
                            // Convert.ToInt64 throws when the converted collective account is not
                            // numeric. The row then goes to the error dialog before reaching any
                            // list.
                            person1.VerdichtungskontoErweitern(Convert.ToInt64(person1.VERDICHTKONTO), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UStID", out pos))
                        {
                            person1.USTID = zeile[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontoart_P", out pos))
                        {
                            // TypKonto is overwritten only when the column exists. General ledger
                            // rows never reach this line.
                            person1.TypKonto = zeile[pos].Replace("\"", "");
                        }

                        // Only the exact text "Debitorkonto" makes a debtor. Every other or
                        // missing Kontoart_P becomes a creditor.
                        if (person1.TypKonto == "Debitorkonto")//TfS0034524
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(person1);
                            if (!Dict_Beschriftungen.ContainsKey(person1.KONTO))
                            {
                                Dict_Beschriftungen.Add(person1.KONTO, person1.KURZBEZ);
                            }
                        }
                        else //TfS0034524
                        {
                            // Both branches register the label under the scaled personal number.
                            // Saldenliste and OffenePosten find it only if their KONTO ends up
                            // equal to that value.
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(person1);
                            if (!Dict_Beschriftungen.ContainsKey(person1.KONTO))
                            {
                                Dict_Beschriftungen.Add(person1.KONTO, person1.KURZBEZ);
                            }
                        }
                        #endregion
                    }

                }
                catch (Exception ex)
                {
                    // ErrorResult receives the exception and the row count. "OK" skips the row,
                    // and any other answer ends the method before the sorting below.
                    string result = sach1.ErrorResult(ex, myZeile).ToString();
                    if (result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            originalKonten.Clear();


            #region Sortierung der Konten

            // Lists are sorted by numeric account, so KONTO must be numeric for every entry here.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            #endregion
        }

        /// <summary>
        /// Einlesen der Buchungsexportdaten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Postings are collected locally and handed on in one call after the loop, because the
            // alt layout needs all lines of a posting number together.
            var buchungsliste = new List<Buchung>();
            // PrepareData splits every line at semicolons using the configured encoding. Each
            // element is one row's field array, indexed by positions from Dict_Buchungen.
            var originalBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int myZeile = 0;
            foreach (var zeile in originalBuchungen)
            {
                // myZeile counts every row, including skipped ones, and is shown in the error
                // dialog.
                myZeile++;
                Buchung buchung = new Buchung();
                Unterkonto uh = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int pos;
                    // Without a Kontonummer column every row is skipped, and the empty list is
                    // still handed on after the loop.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out pos))
                    {
                        buchung.AltKonto = zeile[pos].Replace("\"", "");
                        double test;
                        // Round-tripping through double strips leading zeros and quotes. For
                        // example "00012000" becomes "12000", which keeps keys consistent with the
                        // account master.
                        if (double.TryParse(buchung.AltKonto, out test))
                        {
                            buchung.AltKonto = test.ToString();
                        }
                        #region Skip
                        bool skipKonto = false;
                        double test2;
                        if (double.TryParse(buchung.AltKonto, out test2))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                        // Skip accounts are checked on the integer form, so "01200" and "1200"
                        // match the same entry.
                        if (skipKonto) continue;
                        #endregion
                        // Ermitteln_Konto works from AltKonto and fills uh. The same uh is then
                        // passed to Ermitteln_Gegenkonto, so both calls share it.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uh).ToString();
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

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out pos))
                    {
                        buchung.AltGegenkonto = zeile[pos].Replace("\"", "");
                        double test;
                        if (double.TryParse(buchung.AltGegenkonto, out test))
                        {
                            buchung.AltGegenkonto = test.ToString();
                        }
                        buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uh).ToString();
                        // On a rejected contra account the rejected number is moved into the
                        // account fields, so the hint list always shows the account that failed.
                        if (buchung.Abgelehnt)
                        {
                            buchung.AltKonto = buchung.AltGegenkonto;
                            buchung.KONTO = buchung.GEGENKONTO;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out pos))
                    {
                        // Buchungsnummer also becomes SortNumber below and is the grouping key in
                        // EinzelbuchungenALT.
                        buchung.Buchungssatznummer = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsdatum", out pos))
                    {
                        buchung.BUCHUNGSDATUMTAG = zeile[pos].Replace("\"", "");
                        // WjMonat is computed from the fiscal year start and the posting date. The
                        // calendar month and year are filled separately.
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                        // DateTime.Parse uses the current culture, so posting dates must be in the
                        // system date format, e.g. "31.12.2020" on a German system.
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out pos))
                    {
                        buchung.BELEGDATUM = zeile[pos].Replace("\"", "");
                        // Convert.ToDateTime throws on an empty Belegdatum. The whole line then
                        // goes to the error dialog.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer1", out pos))
                    {
                        buchung.BELEGNR = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer2", out pos))
                    {
                        buchung.BELEGNR2 = zeile[pos].Replace("\"", "");
                    }


                    // "alt" exports carry a single signed Betrag. "neu" exports carry Betrag_Soll,
                    // Betrag_Haben and the signed Betrag_Saldo_Soll_Haben. The version is set in
                    // DatenfelderErmitteln from whether that last column exists.
                    if (faktoren.GdpduVersion == "alt")
                    {
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out pos))
                        {
                            buchung.BETRAG = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        }
                    }


                    else
                    {
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Soll", out pos))
                        {
                            // In the neu layout empty amounts are left at their default instead of
                            // throwing.
                            if (!string.IsNullOrEmpty(zeile[pos].Replace("\"", "")))
                            {
                                buchung.BetragSoll = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Haben", out pos))
                        {
                            if (!string.IsNullOrEmpty(zeile[pos].Replace("\"", "")))
                            {
                                buchung.BetragHaben = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Saldo_Soll_Haben", out pos))
                        {
                            if (!string.IsNullOrEmpty(zeile[pos].Replace("\"", "")))
                            {
                                buchung.BETRAG = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                            }
                        }
                    }




                    // Only BETRAG is tested. In a "neu" export without Betrag_Saldo_Soll_Haben,
                    // every line therefore counts as zero and is dropped.
                    if (buchung.BETRAG == 0) continue; 

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Waehrung", out pos))
                    {
                        // "EUR" is removed so that euro postings carry an empty currency ID. Any
                        // other currency code is kept.
                        buchung.WAEHRUNGSID = zeile[pos].Replace("\"", "").Replace("EUR", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out pos))
                    {
                        // Semicolons are replaced because the import format is
                        // semicolon-delimited.
                        buchung.BUCHUNGSTEXT = zeile[pos].Replace("\"", "").Replace(";", "-");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerschluessel", out pos))
                    {
                        buchung.BUCHSTEUERSL = zeile[pos].Replace("\"", "");
                        // Tax key "0" means no tax key and is stored as empty.
                        if (buchung.BUCHSTEUERSL == "0")
                        {
                            buchung.BUCHSTEUERSL = string.Empty;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_1", out pos))
                    {
                        buchung.KOST1 = zeile[pos].Replace("\"", "");
                        // Both values start as the file's cost centre, and the mapping below
                        // replaces both when an entry exists. Example: Kost_1 100 with a mapping
                        // from 100 to 2100 gives KOST1 and GKOST1 2100.
                        buchung.GKOST1 = zeile[pos].Replace("\"", "");
                        // Cost centre numbers are remapped through the chart mapping when an entry
                        // exists. Otherwise the original value is kept. Contra cost centres always
                        // mirror the cost centre.
                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                        {
                            buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                            buchung.GKOST1 = buchung.KOST1;
                        }

                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_2", out pos))
                    {
                        buchung.KOST2 = zeile[pos].Replace("\"", "");
                        buchung.GKOST2 = zeile[pos].Replace("\"", "");
                        // Same mapping rule, using Dict_Kost2.
                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                        {
                            buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                            buchung.GKOST2 = buchung.KOST2;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_Menge", out pos))
                    {
                        buchung.KOSTMENGE = zeile[pos].Replace("\"", "");
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Anfangsbestand", out pos))
                    {
                        // Stored as read. The posting key chosen below depends only on the
                        // opening-balance accounts, not on this value.
                        buchung.KennungEB = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIdentNr", out pos))
                    {
                        buchung.BUCH_USTID = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Generalumkehr", out pos))
                    {
                        buchung.GeneralumkehrGU = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Kennzeichen", out pos))
                    {
                        buchung.Land = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Name", out pos))
                    {
                        buchung.Landname = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStVa_Datum", out pos))
                    {
                        buchung.DatumZuordSteuerperiode = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungskreis", out pos))
                    {
                        int z1;
                        if (int.TryParse(zeile[pos].Replace("\"", ""), out z1))
                        {
                            // Non-numeric posting circles fall back to 0.
                            buchung.BUCHUNGSKREIS = Convert.ToInt32(zeile[pos].Replace("\"", ""));
                        }
                        else
                        {
                            buchung.BUCHUNGSKREIS = 0;
                        }
                      }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerbetrag", out pos))
                    {
                        // The tax amount is kept as text in BU_FREIESFELD2. EinzelbuchungenALT
                        // compares this text with "0,00" and "VSt" when it chooses its reference
                        // line.
                        buchung.BU_FREIESFELD2 = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("AbweichendesWJ", out pos))
                    {
                        buchung.BesteuerArtABW = zeile[pos].Replace("\"", "");
                    }
                    //dokumentenlink
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Dokumentenlink", out pos))
                    {
                        if (faktoren.Dokumente_Aufbereiten)
                        {
                            buchung.BELEGLINK = zeile[pos].Replace("\"", ""); //TFS15962
                            buchung.SuchstringBelegLink = buchung.BELEGLINK;
                            if (buchung.SuchstringBelegLink != "")
                                {
                                    // Example: .\Dokumente\R123.pdf becomes R123.pdf, while
                                    // SuchstringBelegLink keeps the text with the folder prefix.
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink.Replace(@".\Dokumente\", ""); 

                                    if (buchung.BELEGLINK.Contains(@"exec://:ADD:")) buchung.BELEGLINK = "";
                            }
                        }
                    }

                    // erforderlich zur Sortierung Einzelbuchung ALT
                    buchung.SortNumber = buchung.Buchungssatznummer;
                    // Convert.ToInt64 throws for non-numeric account numbers. The catch then asks
                    // the user whether to go on with the next line.
                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                    // Both type calls take the old account numbers, not the converted ones.
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                    // Postings touching one of the three opening-balance accounts get posting key
                    // 7 and keep their amount as BetragSaldovortrag. All other postings get key 4.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // The three checks run in order and stop at the first match. Example: if
                        // Neu_Skr_Sv_Sach were 9000, any posting with 9000 as account or contra
                        // account gets key 7, with BetragSaldovortrag equal to BETRAG.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }
                    buchungsliste.Add(buchung);
                }
                catch (Exception ex)
                {
                    // On an error the dialog decides. "OK" skips the row. Any other answer returns
                    // without handing the collected postings on, so no posting of this file
                    // reaches the import lists.
                    string result = buchung.ErrorResult(ex, myZeile).ToString();
                    if (result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            // "alt" postings must be regrouped per posting number by EinzelbuchungenALT. "neu"
            // postings go straight to Buchungen_Einzeln_BSL4.
            if (faktoren.GdpduVersion == "alt")
            {
                EinzelbuchungenALT(buchungsliste, faktoren, thirdPartyProvidersImport);
            }
            else
            {
                thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungsliste, faktoren);
            }
            originalBuchungen.Clear();
        }

        /// <summary>
        /// Streaming variant of Buchungen for files above 400000 lines, with the same field
        /// handling. Each physical line is parsed on its own with TextFieldParser, empty lines are
        /// skipped, and z2 counts physical lines including empty ones.
        /// </summary>
        private void Buchungen_Zeilenweise(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            var buchungsliste = new List<Buchung>();
            // z2 grows before the empty-line test, so the number in the error dialog is the
            // physical line number in the file.
            int z2 = 0;

            //TFS16000
            using (StreamReader objReader = new StreamReader(path, encoding))
            {
                // The first line is read like every other line, with no separate header handling
                // in this method.
                string anlageberater = objReader.ReadLine();
                // Reading stops at end of file; empty lines are skipped. Every continue must
                // read the next line first, or the loop would repeat the same line.
                while (anlageberater != null)
                {
                    z2++;
                    if (anlageberater.Length == 0)
                    {
                        anlageberater = objReader.ReadLine();
                        continue;
                    }
                    Buchung buchung = new Buchung();
                    Unterkonto uh = new Unterkonto();
                    string[] zeile2;
                    StringReader oRead3;
                    TextFieldParser oPars3;


                    #region Spalteninhalt ermitteln - TFS16525         
                    // A quoted parse is tried first. If the line has unbalanced quotes, it is
                    // parsed again with quotes treated as ordinary characters.
                    try
                    {
                        // TextFieldParser sees only this one line, so a quoted field cannot
                        // continue onto the next physical line.
                        oRead3 = new StringReader(anlageberater);
                        oPars3 = new TextFieldParser(oRead3);
                        oPars3.Delimiters = new string[] { ";" };
                        oPars3.TextFieldType = FieldType.Delimited;
                        oPars3.HasFieldsEnclosedInQuotes = true;
                        zeile2 = oPars3.ReadFields();
                        oPars3.Dispose();
                        oRead3.Dispose();
                        oRead3 = null;
                    }
                    catch (Exception)
                    {
                        // In this fallback quote characters stay in the fields. The Replace calls
                        // below strip them.
                        oRead3 = new StringReader(anlageberater);
                        oPars3 = new TextFieldParser(oRead3);
                        oPars3.Delimiters = new string[] { ";" };
                        oPars3.TextFieldType = FieldType.Delimited;
                        oPars3.HasFieldsEnclosedInQuotes = false;
                        zeile2 = oPars3.ReadFields();
                        oPars3.Dispose();
                        oRead3.Dispose();
                        oRead3 = null;
                    }
                    #endregion       

                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        int pos;
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out pos))
                        {
                            buchung.AltKonto = zeile2[pos].Replace("\"", "");
                            double test;
                            if (double.TryParse(buchung.AltKonto, out test))
                            {
                                buchung.AltKonto = test.ToString();
                            }
                            #region Skip
                            bool skipKonto = false;
                            double test2;
                            if (double.TryParse(buchung.AltKonto, out test2))
                            {
                                skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }
                            if (skipKonto)
                            {
                                anlageberater = objReader.ReadLine();
                                continue;
                            }
                            #endregion
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uh).ToString();
                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                anlageberater = objReader.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            anlageberater = objReader.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out pos))
                        {
                            buchung.AltGegenkonto = zeile2[pos].Replace("\"", "");
                            double test;
                            if (double.TryParse(buchung.AltGegenkonto, out test))
                            {
                                buchung.AltGegenkonto = test.ToString();
                            }
                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uh).ToString();
                            if (buchung.Abgelehnt)
                            {
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                anlageberater = objReader.ReadLine();
                                continue;
                            }
                        }


                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out pos))
                        {
                            buchung.Buchungssatznummer = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsdatum", out pos))
                        {
                            buchung.BUCHUNGSDATUMTAG = zeile2[pos].Replace("\"", "");
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out pos))
                        {
                            buchung.BELEGDATUM = zeile2[pos].Replace("\"", "");
                            buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer1", out pos))
                        {
                            buchung.BELEGNR = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer2", out pos))
                        {
                            buchung.BELEGNR2 = zeile2[pos].Replace("\"", "");
                        }

                        if (faktoren.GdpduVersion == "alt")
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out pos))
                            {
                                buchung.BETRAG = Convert.ToDouble(zeile2[pos].Replace("\"", ""));
                            }
                        }
                        else
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Soll", out pos))
                            {
                                if (!string.IsNullOrEmpty(zeile2[pos].Replace("\"", "")))
                                {
                                    buchung.BetragSoll = Convert.ToDouble(zeile2[pos].Replace("\"", ""));
                                }
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Haben", out pos))
                            {
                                if (!string.IsNullOrEmpty(zeile2[pos].Replace("\"", "")))
                                {
                                    buchung.BetragHaben = Convert.ToDouble(zeile2[pos].Replace("\"", ""));
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Saldo_Soll_Haben", out pos))
                            {
                                if (!string.IsNullOrEmpty(zeile2[pos].Replace("\"", "")))
                                {
                                    buchung.BETRAG = Convert.ToDouble(zeile2[pos].Replace("\"", ""));
                                }
                            }
                        }

                        // Same zero test as in Buchungen, here compared against 0d.
                        if (buchung.BETRAG == 0d)  //TFS14262
                        {
                            anlageberater = objReader.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Waehrung", out pos))
                        {
                            buchung.WAEHRUNGSID = zeile2[pos].Replace("\"", "").Replace("EUR", string.Empty);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out pos))
                        {
                            buchung.BUCHUNGSTEXT = zeile2[pos].Replace("\"", "").Replace(";", "-");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerschluessel", out pos))
                        {
                            buchung.BUCHSTEUERSL = zeile2[pos].Replace("\"", "");
                            if (buchung.BUCHSTEUERSL == "0")
                            {
                                buchung.BUCHSTEUERSL = string.Empty;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_1", out pos))
                        {
                            buchung.KOST1 = zeile2[pos].Replace("\"", "");
                            buchung.GKOST1 = zeile2[pos].Replace("\"", "");
                            if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                            {
                                buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                                buchung.GKOST1 = buchung.KOST1;
                            }

                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_2", out pos))
                        {
                            buchung.KOST2 = zeile2[pos].Replace("\"", "");
                            buchung.GKOST2 = zeile2[pos].Replace("\"", "");
                            if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                            {
                                buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                                buchung.GKOST2 = buchung.KOST2;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_Menge", out pos))
                        {
                            buchung.KOSTMENGE = zeile2[pos].Replace("\"", "");
                        }


                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Anfangsbestand", out pos))
                        {
                            buchung.KennungEB = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIdentNr", out pos))
                        {
                            buchung.BUCH_USTID = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Generalumkehr", out pos))
                        {
                            buchung.GeneralumkehrGU = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Kennzeichen", out pos))
                        {
                            buchung.Land = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Name", out pos))
                        {
                            buchung.Landname = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStVa_Datum", out pos))
                        {
                            buchung.DatumZuordSteuerperiode = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungskreis", out pos))
                        {
                            int z1;
                            if (int.TryParse(zeile2[pos].Replace("\"", ""), out z1))
                            {
                                buchung.BUCHUNGSKREIS = z1;
                            }
                            else
                            {
                                buchung.BUCHUNGSKREIS = 0;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerbetrag", out pos))
                        {
                            buchung.BU_FREIESFELD2 = zeile2[pos].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("AbweichendesWJ", out pos))
                        {
                            buchung.BesteuerArtABW = zeile2[pos].Replace("\"", "");
                        }
                        //dokumentenlink
                        //TFS15962
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Dokumentenlink", out pos))
                        {
                            if (faktoren.Dokumente_Aufbereiten)
                            {
                                buchung.BELEGLINK = zeile2[pos].Replace("\"", ""); //TFS15962
                                buchung.SuchstringBelegLink = buchung.BELEGLINK;
                                if (buchung.SuchstringBelegLink != "")
                                {
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink.Replace(@".\Dokumente\", "");//15228

                                    if (buchung.BELEGLINK.Contains(@"exec://:ADD:")) buchung.BELEGLINK = "";
                                }
                            }
                        }

                        // erforderlich zur Sortierung Einzelbuchung ALT
                        buchung.SortNumber = buchung.Buchungssatznummer;
                        // Same key-7 and key-4 rules as in Buchungen. Every Convert.ToInt64 here
                        // throws on a non-numeric account and sends the line to the error dialog.
                        buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                        buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BUCHUNGSSL = "4";
                        }
                        buchungsliste.Add(buchung);
                    }
                    catch (Exception ex)
                    {
                        string result = buchung.ErrorResult(ex, z2).ToString();
                        if (result == "OK")
                        {
                            //tFS16000
                            anlageberater = objReader.ReadLine();
                            continue;
                        }
                        else
                        {
                            // Cancel aborts without handing the postings collected so far to the
                            // posting lists.
                            return;
                        }
                    }

                    //tFS16000 
                    anlageberater = objReader.ReadLine();

                }
            }
            // The dispatch is identical to Buchungen. Lines skipped or rejected above never reach
            // it.
            if (faktoren.GdpduVersion == "alt")
            {
                EinzelbuchungenALT(buchungsliste, faktoren, thirdPartyProvidersImport);
            }
            else
            {
                thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungsliste, faktoren);
            }
        }


        /// <summary>
        /// Erzeugen von Buchungen aus Saldenliste für History 
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each balance-list row yields up to 25 postings: one opening posting and one per
            // non-zero debit and credit month. They go straight into
            // thirdPartyProvidersImport.ListeBuchung, so rows processed before a failing row stay
            // added.
            var originalBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int myZeile = 0;
            foreach (var zeile in originalBuchungen)
            {
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto uh = new Unterkonto();

                // Every generated posting gets posting circle 0, and no column is read for it.
                int buchungskreis = 0;
                string comp_konto = string.Empty;
                string comp_gegenkonto = string.Empty;
                string comp_ukonto_konto = string.Empty;
                // The counter grows before any field is read, so it matches the row's position in
                // the prepared data.
                myZeile++;
                try
                {
                    int pos;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out pos))
                    {
                        buchung.AltKonto = zeile[pos].Replace("\"", string.Empty);
                        double test;
                        if (double.TryParse(buchung.AltKonto, out test))
                        {
                            buchung.AltKonto = test.ToString();
                        }
                        #region Skip
                        bool skipKonto = false;
                        double test2;
                        if (double.TryParse(buchung.AltKonto, out test2))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                        // A skipped row creates no postings at all, not even the opening one.
                        if (skipKonto) continue;
                        #endregion
                        // A rejected account goes to the hint list once per row, and none of that
                        // row's postings are built.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uh).ToString();
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        // These three values are copied into every generated posting. comp_konto
                        // holds the old number, comp_gegenkonto the converted KONTO, and
                        // comp_ukonto_konto the UKONTO_KONTO value left by Ermitteln_Konto.
                        comp_konto = buchung.AltKonto;
                        comp_gegenkonto = buchung.KONTO;
                        comp_ukonto_konto = buchung.UKONTO_KONTO;
                        // Lines for the opening-balance accounts themselves are skipped. Their
                        // counter bookings are generated from the other accounts' opening values.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                            buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                            buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // The comparison is on text. KONTO must equal the number as written by
                            // long.ToString, so a converted value with leading zeros would not
                            // match.
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontotyp", out pos))
                    {
                        saldo.TypKonto = zeile[pos].Replace("\"", "");
                        // The export's type letters are remapped: K becomes D (debtor), then L
                        // becomes K (creditor). The order matters, or creditors would turn into
                        // debtors.
                        saldo.TypKonto = saldo.TypKonto.Replace("K", "D");
                        saldo.TypKonto = saldo.TypKonto.Replace("L", "K");

                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S_H", out pos))
                    {
                        saldo.VorzeichenEB = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_Wert", out pos))
                    {
                        saldo.EbSaldo = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    // Anything other than "SOLL" is treated as credit and negated. For example
                    // EB_Wert 500 with "HABEN" gives EbSaldo -500.
                    if (saldo.VorzeichenEB == "SOLL")
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }
                    else //Haben
                    {
                        saldo.EbHaben = saldo.EbSaldo;
                        saldo.EbSaldo = saldo.EbSaldo * -1;
                    }
                    // The opening value becomes a key-7 posting against the opening-balance
                    // account that matches the account type. Types other than S and D go to the
                    // creditor account.
                    if (saldo.EbSaldo != 0)
                    {
                        // A fresh Buchung for each generated posting keeps every list entry a
                        // separate object.
                        buchung = new Buchung();
                        uh = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "7";
                        buchung.AltKonto = comp_konto;
                        buchung.KONTO = comp_gegenkonto;
                        buchung.UKONTO_KONTO = comp_ukonto_konto;
                        // Example: type K in the file becomes D above, so its opening value is
                        // posted against Neu_Skr_Sv_Deb.
                        if (saldo.TypKonto == "S")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (saldo.TypKonto == "D")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        // The sign follows EbSaldo, so a credit opening value is posted as a
                        // negative amount.
                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.WjMonat = 1;
                        // The date comes from BuchungsMonat for fiscal month 1. It is formatted
                        // and then parsed back in the current culture to fill the calendar month
                        // and year.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // The voucher number is built from account and month, e.g. account 1200 in
                        // month 3 gives "1200_3".
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // Each non-zero monthly debit becomes a key-4 posting against the clearing
                    // account, dated by BuchungsMonat for that fiscal month.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_01", out pos))
                    {
                        // When a row fails on a later month, its opening posting and earlier month
                        // postings are already in ListeBuchung, and the error dialog does not
                        // remove them.
                        saldo.Soll01 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll01 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            // Monthly debits get key 4 and the clearing account as contra, unlike
                            // the key-7 opening posting.
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll01;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    // Same pattern for fiscal month 2. For account 1200 the voucher number becomes
                    // 1200_2.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_02", out pos))
                    {
                        saldo.Soll02 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll02 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll02;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_03", out pos))
                    {
                        saldo.Soll03 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll03 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll03;
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    // BuchungsMonat(4) supplies the date. WjMonat stays 4 whatever calendar month
                    // that date falls in.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_04", out pos))
                    {
                        saldo.Soll04 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll04 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll04;
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_05", out pos))
                    {
                        saldo.Soll05 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll05 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll05;
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_06", out pos))
                    {
                        saldo.Soll06 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll06 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll06;
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_07", out pos))
                    {
                        saldo.Soll07 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll07 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll07;
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_08", out pos))
                    {
                        saldo.Soll08 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll08;
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_09", out pos))
                    {
                        saldo.Soll09 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll09 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll09;
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_10", out pos))
                    {
                        saldo.Soll10 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll10 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll10;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_11", out pos))
                    {
                        saldo.Soll11 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll11 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll11;
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    // The debit months end at 12. A column Soll_13 or beyond is not read.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_12", out pos))
                    {
                        saldo.Soll12 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Soll12 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll12;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    // Credit months are posted with the amount as exported, unlike Saldenliste,
                    // which negates them.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_01", out pos))
                    {
                        // Credit month 1 shares voucher number and date with debit month 1. When
                        // both are non-zero, two postings numbered for example 1200_1 are created
                        // against the same clearing account.
                        saldo.Haben01 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben01 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben01;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_02", out pos))
                    {
                        saldo.Haben02 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben02;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_03", out pos))
                    {
                        saldo.Haben03 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben03;
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_04", out pos))
                    {
                        saldo.Haben04 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben04;
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_05", out pos))
                    {
                        saldo.Haben05 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben05;
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_06", out pos))
                    {
                        saldo.Haben06 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben06;
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_07", out pos))
                    {
                        saldo.Haben07 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben07;
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_08", out pos))
                    {
                        saldo.Haben08 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben08;
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_09", out pos))
                    {
                        saldo.Haben09 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben09;
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_10", out pos))
                    {
                        saldo.Haben10 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben10;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_11", out pos))
                    {
                        saldo.Haben11 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben11;
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    // Last credit month. A row is complete only when every present month column
                    // parsed.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_12", out pos))
                    {
                        saldo.Haben12 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                        if (saldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            uh = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = comp_konto;
                            buchung.KONTO = comp_gegenkonto;
                            buchung.UKONTO_KONTO = comp_ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben12;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The catch reports with the last Buchung built in this line, so the dialog
                    // may show a generated posting, not the raw line.
                    string result = buchung.ErrorResult(ex, myZeile).ToString();
                    if (result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        // Cancel ends the method. Postings from earlier rows and from the failing
                        // row's earlier months remain in ListeBuchung.
                        return;
                    }
                }
            }
            originalBuchungen.Clear();
        }

        /// <summary>
        /// Einlesen der Saldenlistendaten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the balance list into Saldo objects, split into general ledger, debtor and
            // creditor lists. Rows with the same key are merged by adding their values, and
            // Dict_Abgleich_Saldenliste keeps the summed end balance per key.
            var originalSalden = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int myZeile = 0;
            foreach (var zeile in originalSalden)
            {
                Saldo saldo = new Saldo();
                myZeile++;
                try
                {
                    int pos;
                    //Common
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Every balance gets the clearing account as its contra account.
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;//TFS14168
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out pos))
                    {
                        saldo.AltKonto = zeile[pos].Replace("\"", "");
                        double test;
                        if (double.TryParse(saldo.AltKonto, out test))
                        {
                            saldo.AltKonto = test.ToString();
                        }
                        // Unlike the posting readers, this reader makes no skip-list check, so
                        // collective accounts appear in the balance lists.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                        string[] vU = saldo.KONTO.Split('.');
                        if (vU.Length > 1)
                        {
                            // Example: converted 4400.1 is stored as 4400, so several sub-accounts
                            // of one main account merge under the same key below.
                            saldo.KONTO = vU[0];
                        }
                        // Convert.ToInt64 throws when the converted account is not numeric. The
                        // line then goes to the error dialog.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontotyp", out pos))
                    {
                        saldo.TypKonto = zeile[pos].Replace("\"", "");
                        saldo.TypKonto = saldo.TypKonto.Replace("K", "D");
                        saldo.TypKonto = saldo.TypKonto.Replace("L", "K");
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S_H", out pos))
                    {
                        saldo.VorzeichenEB = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_Wert", out pos))
                    {
                        // Same sign rule as in Buchungen_Saldenliste. A credit opening value 500
                        // is stored as EbHaben 500 and EbSaldo -500.
                        saldo.EbSaldo = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (saldo.VorzeichenEB == "SOLL")
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }
                    else //Haben
                    {
                        saldo.EbHaben = saldo.EbSaldo;
                        saldo.EbSaldo = saldo.EbSaldo * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_01", out pos))
                    {
                        // Debit months are read as exported. A missing Soll column leaves that
                        // month at its default.
                        saldo.Soll01 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_02", out pos))
                    {
                        saldo.Soll02 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_03", out pos))
                    {
                        saldo.Soll03 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_04", out pos))
                    {
                        saldo.Soll04 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_05", out pos))
                    {
                        saldo.Soll05 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_06", out pos))
                    {
                        saldo.Soll06 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_07", out pos))
                    {
                        saldo.Soll07 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_08", out pos))
                    {
                        saldo.Soll08 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_09", out pos))
                    {
                        saldo.Soll09 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_10", out pos))
                    {
                        saldo.Soll10 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_11", out pos))
                    {
                        saldo.Soll11 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_12", out pos))
                    {
                        saldo.Soll12 = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_01", out pos))
                    {
                        // Credit turnovers are stored negative. JahrBewegung subtracts them, so
                        // with debit 100 and credit 40 the movement is 100 - (-40) = 140.
                        saldo.Haben01 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_02", out pos))
                    {
                        saldo.Haben02 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_03", out pos))
                    {
                        saldo.Haben03 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_04", out pos))
                    {
                        saldo.Haben04 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_05", out pos))
                    {
                        saldo.Haben05 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_06", out pos))
                    {
                        saldo.Haben06 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_07", out pos))
                    {
                        saldo.Haben07 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_08", out pos))
                    {
                        saldo.Haben08 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_09", out pos))
                    {
                        saldo.Haben09 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_10", out pos))
                    {
                        saldo.Haben10 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_11", out pos))
                    {
                        saldo.Haben11 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_12", out pos))
                    {
                        saldo.Haben12 = Convert.ToDouble(zeile[pos].Replace("\"", "")) * -1;
                    }
                    // Sum of the twelve debit months, rounded to cents. Example: debits 100.10 and
                    // 50.25 give JvkzSoll 150.35.
                    saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                    // Because credits were negated, JvkZHaben is zero or negative when the export
                    // has positive credit values.
                    saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);//TFS14169
                    // EndSaldo = opening + movement, rounded to cents. For example -500 + 140 =
                    // -360.
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);//TFS14169
                    // Labels come from Dict_Beschriftungen, which Konten fills. Without konto.csv
                    // in this run the label is empty unless an earlier run stored one.
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.KONTO];
                    }

                    //Saldenlisten über Listen auf Doppelte prüfen
                    string compKey = saldo.BuKr + "_" + saldo.KONTO;
                    // BuKr is not assigned in this method, so within one file the key differs only
                    // by account number. A TypKonto other than S, D or K, including an empty one,
                    // drops the row without a message.
                    if (saldo.TypKonto == "S")
                    {
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(compKey))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(compKey, saldo.EndSaldo);
                        }
                        else
                        {
                            double endsaldo;
                            endsaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[compKey];
                            // The reconciliation dictionary keeps the running sum of end balances
                            // per key.
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[compKey] = endsaldo + saldo.EndSaldo;

                            // Months 13 and 14 are never read from the file, so those sums stay at
                            // their default.
                            var result = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO && y.BuKr == saldo.BuKr);
                            // Example: two rows for 1200 with end balances 100 and -40 leave one
                            // list entry with EndSaldo 60, and the dictionary value is also 60. If
                            // a row of another type used the key first, Find returns null here and
                            // only the dictionary sum changes.
                            if (result != null)
                            {
                                result.EbSoll = result.EbSoll + saldo.EbSoll;
                                result.EbHaben = result.EbHaben + saldo.EbHaben;
                                result.EbSaldo = result.EbSaldo + saldo.EbSaldo;
                                result.JvkzSoll = result.JvkzSoll + saldo.JvkzSoll;
                                result.JvkZHaben = result.JvkZHaben + saldo.JvkZHaben;
                                result.EndSaldo = result.EndSaldo + saldo.EndSaldo;
                                result.Soll01 = result.Soll01 + saldo.Soll01;
                                result.Soll02 = result.Soll02 + saldo.Soll02;
                                result.Soll03 = result.Soll03 + saldo.Soll03;
                                result.Soll04 = result.Soll04 + saldo.Soll04;
                                result.Soll05 = result.Soll05 + saldo.Soll05;
                                result.Soll06 = result.Soll06 + saldo.Soll06;
                                result.Soll07 = result.Soll07 + saldo.Soll07;
                                result.Soll08 = result.Soll08 + saldo.Soll08;
                                result.Soll09 = result.Soll09 + saldo.Soll09;
                                result.Soll10 = result.Soll10 + saldo.Soll10;
                                result.Soll11 = result.Soll11 + saldo.Soll11;
                                result.Soll12 = result.Soll12 + saldo.Soll12;
                                result.Soll13 = result.Soll13 + saldo.Soll13;
                                result.Soll14 = result.Soll14 + saldo.Soll14;
                                result.Haben01 = result.Haben01 + saldo.Haben01;
                                result.Haben02 = result.Haben02 + saldo.Haben02;
                                result.Haben03 = result.Haben03 + saldo.Haben03;
                                result.Haben04 = result.Haben04 + saldo.Haben04;
                                result.Haben05 = result.Haben05 + saldo.Haben05;
                                result.Haben06 = result.Haben06 + saldo.Haben06;
                                result.Haben07 = result.Haben07 + saldo.Haben07;
                                result.Haben08 = result.Haben08 + saldo.Haben08;
                                result.Haben09 = result.Haben09 + saldo.Haben09;
                                result.Haben10 = result.Haben10 + saldo.Haben10;
                                result.Haben11 = result.Haben11 + saldo.Haben11;
                                result.Haben12 = result.Haben12 + saldo.Haben12;
                                result.Haben13 = result.Haben13 + saldo.Haben13;
                                result.Haben14 = result.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    else if (saldo.TypKonto == "D")
                    {
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(compKey))
                        {
                            // Same merge rule for debtors, searched only in ListeSaldenDebitoren.
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(compKey, saldo.EndSaldo);
                        }
                        else
                        {
                            double endsaldo;
                            endsaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[compKey];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[compKey] = endsaldo + saldo.EndSaldo;

                            var result = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO && y.BuKr == saldo.BuKr);
                            if (result != null)
                            {
                                result.EbSoll = result.EbSoll + saldo.EbSoll;
                                result.EbHaben = result.EbHaben + saldo.EbHaben;
                                result.EbSaldo = result.EbSaldo + saldo.EbSaldo;
                                result.JvkzSoll = result.JvkzSoll + saldo.JvkzSoll;
                                result.JvkZHaben = result.JvkZHaben + saldo.JvkZHaben;
                                result.EndSaldo = result.EndSaldo + saldo.EndSaldo;
                                result.Soll01 = result.Soll01 + saldo.Soll01;
                                result.Soll02 = result.Soll02 + saldo.Soll02;
                                result.Soll03 = result.Soll03 + saldo.Soll03;
                                result.Soll04 = result.Soll04 + saldo.Soll04;
                                result.Soll05 = result.Soll05 + saldo.Soll05;
                                result.Soll06 = result.Soll06 + saldo.Soll06;
                                result.Soll07 = result.Soll07 + saldo.Soll07;
                                result.Soll08 = result.Soll08 + saldo.Soll08;
                                result.Soll09 = result.Soll09 + saldo.Soll09;
                                result.Soll10 = result.Soll10 + saldo.Soll10;
                                result.Soll11 = result.Soll11 + saldo.Soll11;
                                result.Soll12 = result.Soll12 + saldo.Soll12;
                                result.Soll13 = result.Soll13 + saldo.Soll13;
                                result.Soll14 = result.Soll14 + saldo.Soll14;
                                result.Haben01 = result.Haben01 + saldo.Haben01;
                                result.Haben02 = result.Haben02 + saldo.Haben02;
                                result.Haben03 = result.Haben03 + saldo.Haben03;
                                result.Haben04 = result.Haben04 + saldo.Haben04;
                                result.Haben05 = result.Haben05 + saldo.Haben05;
                                result.Haben06 = result.Haben06 + saldo.Haben06;
                                result.Haben07 = result.Haben07 + saldo.Haben07;
                                result.Haben08 = result.Haben08 + saldo.Haben08;
                                result.Haben09 = result.Haben09 + saldo.Haben09;
                                result.Haben10 = result.Haben10 + saldo.Haben10;
                                result.Haben11 = result.Haben11 + saldo.Haben11;
                                result.Haben12 = result.Haben12 + saldo.Haben12;
                                result.Haben13 = result.Haben13 + saldo.Haben13;
                                result.Haben14 = result.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    else if (saldo.TypKonto == "K")
                    {
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(compKey))
                        {
                            // Same merge rule for creditors, searched only in
                            // ListeSaldenKreditoren.
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(compKey, saldo.EndSaldo);
                        }
                        else
                        {
                            double endsaldo;
                            endsaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[compKey];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[compKey] = endsaldo + saldo.EndSaldo;

                            var result = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO && y.BuKr == saldo.BuKr);
                            if (result != null)
                            {
                                result.EbSoll = result.EbSoll + saldo.EbSoll;
                                result.EbHaben = result.EbHaben + saldo.EbHaben;
                                result.EbSaldo = result.EbSaldo + saldo.EbSaldo;
                                result.JvkzSoll = result.JvkzSoll + saldo.JvkzSoll;
                                result.JvkZHaben = result.JvkZHaben + saldo.JvkZHaben;
                                result.EndSaldo = result.EndSaldo + saldo.EndSaldo;
                                result.Soll01 = result.Soll01 + saldo.Soll01;
                                result.Soll02 = result.Soll02 + saldo.Soll02;
                                result.Soll03 = result.Soll03 + saldo.Soll03;
                                result.Soll04 = result.Soll04 + saldo.Soll04;
                                result.Soll05 = result.Soll05 + saldo.Soll05;
                                result.Soll06 = result.Soll06 + saldo.Soll06;
                                result.Soll07 = result.Soll07 + saldo.Soll07;
                                result.Soll08 = result.Soll08 + saldo.Soll08;
                                result.Soll09 = result.Soll09 + saldo.Soll09;
                                result.Soll10 = result.Soll10 + saldo.Soll10;
                                result.Soll11 = result.Soll11 + saldo.Soll11;
                                result.Soll12 = result.Soll12 + saldo.Soll12;
                                result.Soll13 = result.Soll13 + saldo.Soll13;
                                result.Soll14 = result.Soll14 + saldo.Soll14;
                                result.Haben01 = result.Haben01 + saldo.Haben01;
                                result.Haben02 = result.Haben02 + saldo.Haben02;
                                result.Haben03 = result.Haben03 + saldo.Haben03;
                                result.Haben04 = result.Haben04 + saldo.Haben04;
                                result.Haben05 = result.Haben05 + saldo.Haben05;
                                result.Haben06 = result.Haben06 + saldo.Haben06;
                                result.Haben07 = result.Haben07 + saldo.Haben07;
                                result.Haben08 = result.Haben08 + saldo.Haben08;
                                result.Haben09 = result.Haben09 + saldo.Haben09;
                                result.Haben10 = result.Haben10 + saldo.Haben10;
                                result.Haben11 = result.Haben11 + saldo.Haben11;
                                result.Haben12 = result.Haben12 + saldo.Haben12;
                                result.Haben13 = result.Haben13 + saldo.Haben13;
                                result.Haben14 = result.Haben14 + saldo.Haben14;
                            }
                        }

                    }
                }
                catch (Exception ex)
                {
                    // "OK" skips the row, and any other answer returns before the sorting below.
                    string result = saldo.ErrorResult(ex, myZeile).ToString();
                    if (result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            originalSalden.Clear();

            //Sortierung der Stapel nach Kontonummer
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Einlesen der offenen Posten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void OffenePosten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the open items and files each one twice: into the list for its account type
            // and into ListeOffenePosten. Both lists hold the same object.
            var originalOps = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int myZeile = 0;
            foreach (var zeile in originalOps)
            {
                myZeile++;
                int pos = 0;
                OffenerPosten opaktuell = new OffenerPosten();
                try
                {
                    //Common
                    opaktuell.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
                    // The posting date is today's date in the current culture's short format, not
                    // a date from the file.
                    opaktuell.MANDANT = faktoren.Mandant_Nummer_Neu;
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Kontonummer", out pos))
                    {
                        opaktuell.AltKonto = zeile[pos].Replace("\"", "");
                        double test;
                        if (double.TryParse(opaktuell.AltKonto, out test))
                        {
                            opaktuell.AltKonto = test.ToString();
                        }
                    }
                    else
                    {
                        continue;
                    }
                    // Rows without a Kontonummer column never reach the conversion. Sub-account
                    // parts are cut off as in the other readers.
                    opaktuell.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(opaktuell.AltKonto, faktoren.KrWechselAktiv);
                    string[] vU = opaktuell.KONTO.Split('.');
                    if (vU.Length > 1)
                    {
                        opaktuell.KONTO = vU[0];
                    }
                    // Throws on a non-numeric converted account, which sends the row to the error
                    // dialog.
                    opaktuell.NEU_KontoNummernErweiternKonto(Convert.ToInt64(opaktuell.KONTO), opaktuell.AltKonto, faktoren);
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegdatum", out pos))
                    {
                        opaktuell.BELEGDATUM = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegnummer1", out pos))
                    {
                        opaktuell.BELEGNR = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegnummer2", out pos))
                    {
                        opaktuell.BELEGNR2 = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Betrag", out pos))
                    {
                        // Parsed in the current culture, so an empty Betrag throws.
                        opaktuell.BETRAG = Convert.ToDouble(zeile[pos].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Waehrung", out pos))
                    {
                        // The currency is kept as read, including EUR, unlike in the posting
                        // readers.
                        opaktuell.WAEHRUNGSID = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Gegenkontonummer", out pos))
                    {
                        // The contra account is stored in its old form and not converted.
                        // GEGENKONTO is set below from the clearing account for the item's type.
                        opaktuell.AltGegenKonto = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Buchungstext", out pos))
                    {
                        opaktuell.BUCHUNGSTEXT = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Valutadatum", out pos))
                    {
                        opaktuell.VALUTADATUM = zeile[pos].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Faelligkeitsdatum", out pos))
                    {
                        opaktuell.FaelligkeitsDatum = zeile[pos].Replace("\"", "");
                    }
                    // Every open item carries posting key 90.
                    opaktuell.BUCHUNGSSL = "90";

                    string _kurzbez = string.Empty;
                    // Account type follows the length of the old number: up to
                    // Alt_Skr_Laenge_Sachkonten digits means general ledger. Longer numbers are
                    // sorted by range after scaling with Multiplikator_Personenkonten.
                    if (Convert.ToInt64(opaktuell.AltKonto.Length) <= faktoren.Alt_Skr_Laenge_Sachkonten) //Sachkonto
                    {
                        // The label lookup uses the converted KONTO, and _kurzbez stays empty when
                        // Konten did not register that number.
                        opaktuell.TypKonto = "S";
                        if (Dict_Beschriftungen.ContainsKey(opaktuell.KONTO))
                        {
                            _kurzbez = Dict_Beschriftungen[opaktuell.KONTO];
                        }
                        opaktuell.KURZBEZ = _kurzbez;
                        opaktuell.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;
                        thirdPartyProvidersImport.ListeOpSachkonten.Add(opaktuell);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(opaktuell);
                    }
                    else
                    {
                        // Debtor range is strictly between the end of the general ledger range and
                        // the start of the creditor range. Everything else falls to creditors.
                        if (Convert.ToInt64(opaktuell.AltKonto) * faktoren.Multiplikator_Personenkonten > faktoren.Neu_Skr_Bis_Sachkonten
                            && Convert.ToInt64(opaktuell.AltKonto) * faktoren.Multiplikator_Personenkonten < faktoren.Neu_Skr_Von_Kreditoren) //Debitorenkonto
                        {
                            // Example with multiplier 1, Neu_Skr_Bis_Sachkonten 9999 and
                            // Neu_Skr_Von_Kreditoren 70000: old account 10001 is a debtor, and
                            // 70000 and above are creditors. The test multiplies the old number,
                            // not the converted KONTO.
                            opaktuell.TypKonto = "D";
                            if (Dict_Beschriftungen.ContainsKey(opaktuell.KONTO))
                            {
                                _kurzbez = Dict_Beschriftungen[opaktuell.KONTO];
                            }
                            opaktuell.KURZBEZ = _kurzbez;
                            opaktuell.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
                            thirdPartyProvidersImport.ListeOpDebitoren.Add(opaktuell);
                            thirdPartyProvidersImport.ListeOffenePosten.Add(opaktuell);
                        }
                        else //Kreditorenkonto
                        {
                            // Every longer number outside the debtor range lands here, including
                            // one at or below Neu_Skr_Bis_Sachkonten after scaling. Unlike Konten,
                            // no Kontoart_P text is used.
                            opaktuell.TypKonto = "K";
                            if (Dict_Beschriftungen.ContainsKey(opaktuell.KONTO))
                            {
                                _kurzbez = Dict_Beschriftungen[opaktuell.KONTO];
                            }
                            opaktuell.KURZBEZ = _kurzbez;
                            opaktuell.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                            thirdPartyProvidersImport.ListeOpKreditoren.Add(opaktuell);
                            thirdPartyProvidersImport.ListeOffenePosten.Add(opaktuell);
                        }
                    }
                }
                catch (Exception ex)
                {
                    string result = opaktuell.ErrorResult(ex, myZeile).ToString();
                    if (result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            originalOps.Clear();

            // Sorted by account, then voucher date. An empty or invalid BELEGDATUM sorts first.
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => BelegdatumSortierwert(datum.BELEGDATUM)).ToList(); //TfS14150
            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => BelegdatumSortierwert(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpSachkonten = thirdPartyProvidersImport.ListeOpSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => BelegdatumSortierwert(datum.BELEGDATUM)).ToList();
        }

        /// <summary>
        /// When parsing fails, the out value is default(DateTime), which is DateTime.MinValue.
        /// Parsing follows the current culture, so a text such as 31.12.2020 gets its real date
        /// only where that format is valid.
        /// </summary>
        private static DateTime BelegdatumSortierwert(string belegdatum)
        {
            DateTime datum;
            DateTime.TryParse(belegdatum, out datum);
            return datum;
        }

        /// <summary>
        /// Einzelbuchungen ohne Gruppen (alt, vor 2012)
        /// </summary>
        /// <param name="buchungsliste"></param>
        /// <param name="faktoren"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void EinzelbuchungenALT(List<Buchung> buchungsliste, Faktoren faktoren, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Used for the alt layout, where one posting number can span several lines. Every
            // result goes to thirdPartyProvidersImport.ListeBuchung.
            Buchung buchung = new Buchung();

            // Groups postings by Buchungssatznummer. A group of one is taken as is. A group of two
            // keeps one line. A larger group is a split posting and is rebuilt line by line
            // against the first position.
            foreach (System.Linq.IGrouping<string, Buchung> belegIndexPositionen in
                     from position in buchungsliste
                     group position by position.Buchungssatznummer
                     into Group
                     select Group)
            {
                // LINQ grouping keeps the order in which each posting number first appears, and
                // each group keeps the input order of its lines.
                buchung = new Buchung();

                int AnzahlSaetze = belegIndexPositionen.Count();

                switch (AnzahlSaetze)
                {
                    case 1:
                        {
                            // A single line is added as it is.
                            buchung = belegIndexPositionen.First();
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            break;
                        }
                    case 2:
                        {
                            // The first line is kept when it carries a contra account.
                            if (Convert.ToInt64(belegIndexPositionen.First().GEGENKONTO) > 0)
                            {
                                // A first-line GEGENKONTO of 0 or below picks the second line
                                // instead. This method has no try block, so a non-numeric value
                                // propagates to the posting reader that called it.
                                buchung = belegIndexPositionen.First();
                            }
                            else
                            {
                                buchung = belegIndexPositionen.Last();
                            }
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            break;
                        }
                    default:
                        {
                            #region Mehr als zwei Positionen pro Satznummer

                            List<Buchung> positions = new List<Buchung>();
                            foreach (Buchung fieldValue in belegIndexPositionen)
                            {
                                positions.Add(fieldValue);
                            }

                            //bei Soll Gegenkonto = Haben Konto
                            int swapit = 0;
                            // If any position has an account or contra account above
                            // Neu_Skr_Bis_Sachkonten, a personal account is involved. The
                            // positions are then sorted with the highest account first, so the
                            // debtor or creditor line becomes position 0.
                            for (int i = 0; i < positions.Count; i++)
                            {
                                if (Convert.ToInt64(positions[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten) { swapit = 1; }
                                else if (Convert.ToInt64(positions[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten) { swapit = 1; }
                            }
                            if (swapit == 1)
                            {
                                // Example: KONTO values 1200, 10001 and 4400 are reordered to
                                // 10001, 4400, 1200.
                                positions = positions.OrderByDescending(buchungssatz => Convert.ToInt64(buchungssatz.KONTO)).ToList();
                            }
                            //bei Soll Gegenkonto = Haben Konto

                            int saldovortrag = swapit;
                            // saldovortrag starts as 0 or 1, taken from swapit. Z: or Anzahlung in
                            // any line's text raises it to 2. When the first line is personal,
                            // value 2 then books it and every later line against the clearing
                            // account.
                            for (int i = 0; i < positions.Count; i++)
                            {
                                if (positions[i].BUCHUNGSTEXT.Contains("Z:") || positions[i].BUCHUNGSTEXT.Contains("Anzahlung"))
                                {
                                    saldovortrag = 2;
                                }
                            }


                            int vkz1 = 0;
                            int vkz2 = 0;
                            long hilfskonto = 0;
                            long hilfsgegenkonto = 0;
                            double hilfsbetrag = 0;
                            string hilfsukontokonto = "";
                            // vkz1, vkz2 and the hilfs values belong to one group only. They start
                            // at 0 or empty for every group of three or more lines.
                            for (int i = 0; i < positions.Count; i++)
                            {

                                // Position 0 sets the pattern for the rest of the group. vkz1 = 1
                                // means later lines are redirected against the personal account or
                                // the clearing account. vkz2 = 1 means position 0 was written.
                                if (i == 0)
                                {
                                    buchung = new Buchung(positions[i]);

                                    // If saldovortrag is 0, a D or K first line is written
                                    // unchanged and vkz1 stays 0.
                                    if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
                                    {
                                        if (saldovortrag == 1)
                                        {
                                            // The personal account number is kept so every later
                                            // position can use it as its contra account.
                                            hilfsukontokonto = buchung.KONTO;
                                            // Only the personal line loses its contra account and
                                            // cost centres. The later lines receive this account
                                            // as their contra instead.
                                            buchung.GEGENKONTO = "";

                                            //Nicht berücksichtigen, da es bei einem Beleg mit mehreren Gegenkonten zu falschen Begleitfeldern beim Sachkonto kommt
                                            buchung.UKONTO_GKONTO = "";
                                            buchung.BETRAG = buchung.BETRAG;
                                            buchung.KOST1 = "";
                                            buchung.KOST2 = "";
                                            buchung.GKOST1 = "";
                                            buchung.GKOST2 = "";
                                            vkz1 = 1;
                                        }
                                        else if (saldovortrag == 2)
                                        {
                                            // Here the personal line keeps its cost centres and
                                            // gets the clearing account as contra.
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            vkz1 = 1;
                                        }
                                    }
                                    else if (buchung.TypKonto == "S")
                                    {
                                        // A general ledger first line with tax amount "0,00", with
                                        // "VSt", or with no contra account is skipped. It is then
                                        // not used as the reference for duplicate detection.
                                        if (buchung.BU_FREIESFELD2 == "0,00" || buchung.BU_FREIESFELD2 == "VSt" || Convert.ToInt64(buchung.GEGENKONTO) == 0)
                                        {
                                            // A skipped first line leaves vkz2 at 0 and the hilfs
                                            // values at 0, so the second line is not dropped by
                                            // the rule below and no mirror reference exists yet.
                                            continue;
                                        }
                                        else
                                        {
                                            // Remembers account, contra account and amount so that
                                            // the mirrored line of the same posting (accounts
                                            // swapped, same absolute amount) can be dropped below.
                                            hilfskonto = Convert.ToInt64(buchung.KONTO);
                                            hilfsgegenkonto = Convert.ToInt64(buchung.GEGENKONTO);
                                            hilfsbetrag = buchung.BETRAG;
                                        }

                                    }

                                    // Personal first lines and general ledger first lines that
                                    // passed the test are both written here.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    vkz2 = 1;
                                    continue;
                                }
                                else if (i == 1 && vkz2 == 1 && vkz1 == 0) { continue; }

                                // Every later line reaches this point, except a second line
                                // dropped because the first was written without redirection.
                                // Example: in a group of three with a normally written general
                                // ledger first line, line two is dropped and line three is
                                // processed.
                                buchung = new Buchung(positions[i]);
                                long _gegenk = Convert.ToInt64(buchung.GEGENKONTO);
                                // Positions without a contra account carry no posting of their
                                // own.
                                if (Convert.ToInt64(buchung.GEGENKONTO) == 0) { continue; }

                                if (vkz1 == 1)
                                {

                                    if (saldovortrag == 1)
                                    {
                                        buchung.GEGENKONTO = hilfsukontokonto;
                                        // When the redirected contra account equals the line's own
                                        // account, the original contra account becomes the
                                        // account. This avoids a posting against itself.
                                        if (buchung.GEGENKONTO == buchung.KONTO)
                                        {
                                            // Trace: personal account 10001 and a later line with
                                            // KONTO 10001 and contra 4400. The contra becomes
                                            // 10001, which equals the account, so KONTO becomes
                                            // 4400 and the posting reads 4400 against 10001.
                                            buchung.KONTO = _gegenk.ToString();
                                        }
                                    }
                                    else if (saldovortrag == 2)
                                    {
                                        // With saldovortrag 2 every later line is booked against
                                        // the clearing account, whatever contra it had.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    }

                                }


                                if (vkz1 == 0)
                                {
                                    // The mirror test uses absolute amounts because the mirrored
                                    // line may carry the opposite sign.
                                    if (Convert.ToInt64(buchung.GEGENKONTO) == hilfskonto && Convert.ToInt64(buchung.KONTO) == hilfsgegenkonto
                                        && Math.Abs(buchung.BETRAG) == Math.Abs(hilfsbetrag)) { continue; }
                                }

                                // Each written line becomes the new reference, so only directly
                                // consecutive mirror pairs are removed.
                                hilfsbetrag = buchung.BETRAG;
                                hilfskonto = Convert.ToInt64(buchung.KONTO);
                                hilfsgegenkonto = Convert.ToInt64(buchung.GEGENKONTO);

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            #endregion
                            break;
                        }
                }
            }
            // The input list is emptied after regrouping. The postings now live only in
            // ListeBuchung.
            buchungsliste.Clear();
        }

        /// <summary>
        /// Einlesen Anlagenbuchhaltung - Stamm
        /// </summary>
        /// <param name="listeOriginalAnlagenInventarStamm"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The last list element is skipped because splitting at the final CRLF leaves an empty
            // trailing entry.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                #region Spalteninhalt ermitteln
                // Each line is parsed again from text, first with quoted fields, then with quotes
                // as plain characters if TextFieldParser rejects the quoting. All columns below
                // are fixed positions in anl.csv, not looked up in index.xml.
                string[] zeiles;
                StringReader oRead;
                TextFieldParser oPars;
                try
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = true;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                catch (Exception)
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = false;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                #endregion

                Wirtschaftsgut inv1 = new Wirtschaftsgut();
                Inventarentwicklung invEtw = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                try
                {
                    inv1.Buchungskreis = 0;
                    // Column 0 holds the ledger account of the asset, column 2 its ID. Slashes are
                    // stripped from the ID.
                    long _lonkHilf = Convert.ToInt64(zeiles[0]);
                    // The asset account is converted with the same chart mapping as the ledger
                    // readers, and only the part before a dot is kept.
                    string[] vU = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(_lonkHilf), faktoren.KrWechselAktiv).Split('.');
                    inv1.FibuKonto = Convert.ToInt64(vU[0]);
                    if (vU.Length > 1)
                    {
                        inv1.FibuKonto = Convert.ToInt64(vU[0]);
                    }
                    inv1.NEU_KontoNummernErweiternKonto(Convert.ToInt64(inv1.FibuKonto), faktoren);

                    // Example: ID A/17 becomes A17. It serves as both WgId and Inventarnummer and
                    // links the master record to its movements.
                    inv1.WgId = zeiles[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    inv1.Inventarnummer = inv1.WgId;
                    // Semicolons inside the quoted description become spaces.
                    inv1.InventarBezeichnung = zeiles[5].Replace(";", " ");
                    inv1.Afa_Art = zeiles[7];
                    // Depreciation method texts map to numeric codes. An empty text means none
                    // (80). Unknown texts pass through unchanged.
                    if (string.IsNullOrEmpty(inv1.Afa_Art))
                    {
                        inv1.Afa_Art = "80"; //TFS14164
                    }
                    else if (inv1.Afa_Art.Equals("Degressiv mit automatischem Übergang"))
                    {
                        inv1.Afa_Art = "2";
                        // Only this text and Gebäude-linear also fill Afa_ArtText; the other known
                        // texts set the code alone. Matching is exact and case-sensitive.
                        inv1.Afa_ArtText = "Degressiv mit automatischem Übergang";
                    }
                    else if (inv1.Afa_Art.Equals("Gebäude-linear"))
                    {
                        inv1.Afa_Art = "1";
                        inv1.Afa_ArtText = "Gebäude-linear";
                    }
                    else if (inv1.Afa_Art.Equals("Geom.-degressiv"))
                    {
                        inv1.Afa_Art = "2";
                    }
                    else if (inv1.Afa_Art.Equals("GWG"))
                    {
                        inv1.Afa_Art = "4";
                    }
                    else if (inv1.Afa_Art.Equals("GWG-Vollabschreibung"))
                    {
                        inv1.Afa_Art = "4";
                    }
                    else if (inv1.Afa_Art.Equals("keine Abschreibung"))
                    {
                        inv1.Afa_Art = "80";
                    }
                    else if (inv1.Afa_Art.Equals("Linear"))
                    {
                        inv1.Afa_Art = "1";
                    }
                    else if (inv1.Afa_Art.Equals("Linear mit freiem %-Satz"))
                    {
                        inv1.Afa_Art = "1";
                    }
                    else if (inv1.Afa_Art.Equals("lineare Gebäude-AfA 4%"))
                    {
                        inv1.Afa_Art = "11";
                    }
                    else if (inv1.Afa_Art.Equals("lineare Gebäude-AfA 3%"))
                    {
                        inv1.Afa_Art = "10";
                    }
                    else if (inv1.Afa_Art.Equals("Poolabschreibung 4"))
                    {
                        inv1.Afa_Art = "4";
                    }
                    else if (inv1.Afa_Art.Equals("Poolabschreibung GWG"))
                    {
                        inv1.Afa_Art = "7";
                    }

                    // Columns 9 to 14 feed AKHKDatum, Afa_BeginnDatum, NutzungsdauerMonate (11),
                    // Afa_Prozent (12), AKHKBeginnWj (13) and AKHKEndeWj (14). The numeric ones
                    // are parsed in the current culture and throw on empty text.
                    inv1.AKHKDatum = zeiles[9];
                    inv1.Afa_BeginnDatum = zeiles[10];
                    inv1.Afa_Prozent = zeiles[12];
                    inv1.NutzungsdauerMonate = Convert.ToInt32(zeiles[11]);
                    inv1.AKHKBeginnWj = Convert.ToDouble(zeiles[13]);
                    inv1.AKHKEndeWj = Convert.ToDouble(zeiles[14]);

                    // Column 20 is this year's depreciation, column 21 the value at year end and
                    // column 22 the value at year start. Columns 20 and 22 are used again further
                    // down.
                    double _stWertRestnd = Convert.ToDouble(zeiles[20]);
                    inv1.StWertWjBeg = Convert.ToDouble(zeiles[22]);
                    inv1.StWertWjEnd = Convert.ToDouble(zeiles[21]);

                    inv1.SAfaArtText = zeiles[24];
                    if (!string.IsNullOrWhiteSpace(inv1.SAfaArtText))
                    {
                        // Column 25 is read only when column 24 has text. The exact text Paragraph
                        // 7g becomes 1, and other texts pass through unchanged.
                        inv1.SAfaArt = zeiles[25];
                        if (inv1.SAfaArt == "Paragraph 7g")
                        {
                            inv1.SAfaArt = "1";
                        }
                    }
                    inv1.SAfaGesProz = zeiles[26];
                    inv1.SAfaGes = Convert.ToDouble(zeiles[27]);//SAfaGes         
                    inv1.SAfaAufzuLj = Convert.ToDouble(zeiles[30]);

                    inv1.NAfaWjEnd = Convert.ToDouble(zeiles[19]);//naAfa     
                    // Prior depreciation = accumulated at year end minus this year's (col 19 - col
                    // 20). If negative, it is cost at year start minus book value at year start.
                    // It is 0 when cost at year start is 0.
                    inv1.NAfaVj = Math.Round(inv1.NAfaWjEnd - _stWertRestnd, 2);  //naAfa
                    // Trace: NAfaWjEnd 4000 and this year's 1000 give NAfaVj 3000. With NAfaWjEnd
                    // 500 and this year's 800, the result -300 is replaced by AKHKBeginnWj 10000
                    // minus the column 22 value 9500, which is 500.
                    if (inv1.NAfaVj < 0) { inv1.NAfaVj = Math.Round(inv1.AKHKBeginnWj - Convert.ToDouble(zeiles[22]), 2); } //TFS 14565
                    if (inv1.AKHKBeginnWj == 0) { inv1.NAfaVj = 0; } //TFS 14565 kein Zugang, dann NAfaVj = 0

                    //Anlagenbuchführung erwartet diese Daten
                    inv1.Restwert = 1;
                    inv1.UebDegLin = "1";
                    inv1.WirkGlAfaBetrag = "1";
                    inv1.Rundung = "1";
                    inv1.UstObjekt = "1";

                    invEtw.Buchungskreis = 0;
                    // The development record mirrors the master record: same number, label,
                    // account and useful life.
                    invEtw.Inventarnummer = inv1.Inventarnummer;
                    invEtw.Bezeichnung = inv1.InventarBezeichnung;
                    invEtw.FibuKonto = inv1.FibuKonto;
                    invEtw.GesNd = inv1.NutzungsdauerMonate;
                    invEtw.Akhk_Datum = inv1.AKHKDatum;
                    invEtw.Akhk_BeginnWj = inv1.AKHKBeginnWj;
                    invEtw.Akhk_EndeWj = inv1.AKHKEndeWj;
                    // Column 15 feeds both the cost and book value additions, column 16 both
                    // disposals, and column 18 both write-ups.
                    invEtw.Akhk_Zugang = Convert.ToDouble(zeiles[15]);
                    invEtw.Akhk_Abgang = Convert.ToDouble(zeiles[16]);
                    invEtw.Akhk_Zuschreibung = Convert.ToDouble(zeiles[18]);
                    invEtw.Buchwert_Zugang = Convert.ToDouble(zeiles[15]);
                    invEtw.Buchwert_Abgang = Convert.ToDouble(zeiles[16]);
                    invEtw.Buchwert_Zuschreibung = Convert.ToDouble(zeiles[18]);
                    invEtw.Buchwert_Afa = Convert.ToDouble(zeiles[20]);
                    invEtw.Buchwert_EndeWj = Convert.ToDouble(zeiles[21]);
                    invEtw.Buchwert_BeginnWj = Convert.ToDouble(zeiles[22]);
                    invEtw.Buchwert_SoAfa = Convert.ToDouble(zeiles[30]);

                    invEtw.Afa_BeginnDatum = inv1.Afa_BeginnDatum;
                    invEtw.Afa_Prozent = inv1.Afa_Prozent;
                    // Depreciation at year start = cost minus book value at year start. For
                    // example 10000 - 6000 = 4000.
                    invEtw.Afa_BeginnWj = invEtw.Akhk_BeginnWj - invEtw.Buchwert_BeginnWj;
                    // Year-end depreciation is the accumulated value from column 19.
                    invEtw.Afa_EndeWj = inv1.NAfaWjEnd;

                    invEtw.Afa_Zugang = Convert.ToDouble(zeiles[20]);
                    invEtw.Afa_Art = inv1.Afa_Art;
                    invEtw.UstObjekt = "1";

                    // On disposal the book value comes from column 23, and disposed depreciation =
                    // start depreciation + this year's.
                    if (invEtw.Akhk_Abgang != 0)
                    {
                        // Example: Afa_BeginnWj 4000 and Afa_Zugang 1000 give Afa_Abgang 5000.
                        // Without a disposal, column 23 and Afa_Abgang are not set.
                        invEtw.Buchwert_Abgang = Convert.ToDouble(zeiles[23]);
                        invEtw.Afa_Abgang = Math.Round(invEtw.Afa_BeginnWj + invEtw.Afa_Zugang, 2);
                    }

                }
                catch (Exception ex)
                {
                    // The line shown is the zero-based list index i, so the first line of anl.csv
                    // appears as 0.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + inv1.Inventarnummer + Environment.NewLine +
                        "Bezeichnung: " + inv1.InventarBezeichnung + Environment.NewLine +
                        "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                        "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                        "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                        "Meldung: " + Environment.NewLine + ex.Message,
                        "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        // OK skips this asset. Cancel stops the remaining assets of this step
                        // only.
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                        default:
                            continue;
                    }
                }
                // Master and development records are added only after the whole try block
                // succeeded.
                thirdPartyProvidersImport.ListeInventarstamm.Add(inv1);
                thirdPartyProvidersImport.ListeInventarEntwicklung.Add(invEtw);

                //Inventar der Bewegung hinzufügen
                inventarBewegung.Buchungskreis = 0;
                // Carry-forward movement of type 100, dated at the fiscal year beginning. It
                // carries book value and cost at year start, with NAfaVj as prior depreciation.
                inventarBewegung.WgId = inv1.WgId;
                inventarBewegung.BewegKey = "1";
                inventarBewegung.BewegDatum = faktoren.Wj_Beginn;
                inventarBewegung.BewegArtNr = "100";
                inventarBewegung.BewegArtText = "\"Vortrag\"";
                inventarBewegung.IntNrBeweg = "1";
                inventarBewegung.KzIntExt = "i";
                inventarBewegung.StWert = inv1.StWertWjBeg.ToString();
                inventarBewegung.AhkBetrag = inv1.AKHKBeginnWj.ToString();
                inventarBewegung.NAfa = inv1.NAfaVj;
                // The carry-forward movement (100) is written only for assets that had cost at
                // year start.
                if (Convert.ToDouble(inventarBewegung.AhkBetrag) != 0)
                {
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
            }

        }

        /// <summary>
        /// Einlesen Anlagenbuchhaltung - AfA
        /// </summary>
        /// <param name="listeOriginalAnlagenInventarStamm"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Parses anl.csv again, independent of the master step. Each successfully parsed asset
            // gets one movement of type 7000, even when this year's depreciation in column 20 is
            // 0.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                #region Spalteninhalt ermitteln
                string[] zeiles;
                StringReader oRead;
                TextFieldParser oPars;
                try
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = true;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                catch (Exception)
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = false;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                #endregion

                Wirtschaftsgut inv1 = new Wirtschaftsgut();
                Inventarentwicklung invEtw = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                try
                {
                    inv1.Buchungskreis = 0;
                    long _lonkHilf = Convert.ToInt64(zeiles[0]);
                    string[] vU = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(_lonkHilf), faktoren.KrWechselAktiv).Split('.');
                    inv1.FibuKonto = Convert.ToInt64(vU[0]);
                    if (vU.Length > 1)
                    {
                        inv1.FibuKonto = Convert.ToInt64(vU[0]);
                    }
                    inv1.NEU_KontoNummernErweiternKonto(Convert.ToInt64(inv1.FibuKonto), faktoren);

                    inv1.WgId = zeiles[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    inv1.Inventarnummer = inv1.WgId;
                    inv1.InventarBezeichnung = zeiles[5].Replace(";", " ");
                    inv1.Afa_Art = zeiles[7];
                    if (string.IsNullOrEmpty(inv1.Afa_Art))
                    {
                        inv1.Afa_Art = "80";
                    }
                    else
                    {
                        // Plain text replacement, so "Linear mit freiem %-Satz" becomes "1 mit
                        // freiem %-Satz" in this step.
                        inv1.Afa_Art = inv1.Afa_Art.Replace("Linear", "1");
                        // The replacements run in order Linear, GWG-Vollabschreibung,
                        // Geom.-degressiv and then Gebäude-linear. Replace is case-sensitive, so
                        // the first call leaves the lower-case linear in Gebäude-linear alone.
                        inv1.Afa_Art = inv1.Afa_Art.Replace("GWG-Vollabschreibung", "4");
                        inv1.Afa_Art = inv1.Afa_Art.Replace("Geom.-degressiv", "2");
                        inv1.Afa_Art = inv1.Afa_Art.Replace("Gebäude-linear", "1");
                    }

                    inv1.AKHKDatum = zeiles[9];
                    inv1.Afa_BeginnDatum = zeiles[10];

                    inv1.NutzungsdauerMonate = Convert.ToInt32(zeiles[11]);
                    inv1.AKHKBeginnWj = Convert.ToDouble(zeiles[13]);

                    inv1.NAfaWjEnd = Convert.ToDouble(zeiles[19]);
                    inv1.NAfaVj = Math.Round(inv1.NAfaWjEnd - Convert.ToDouble(zeiles[20]), 2);

                    inventarBewegung.NAfa = inv1.NAfaWjEnd;
                    // Bmgl holds the cost at year start as text, and BmglRestNd the useful life in
                    // months.
                    inventarBewegung.Bmgl = inv1.AKHKBeginnWj.ToString();
                    inventarBewegung.BmglRestNd = inv1.NutzungsdauerMonate.ToString();

                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = inv1.WgId;
                    inventarBewegung.BewegKey = "1";
                    // One regular depreciation movement (7000) per asset at fiscal year end, with
                    // this year's amount from column 20.
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = "7000";
                    inventarBewegung.BewegArtText = "\"Normal-Afa\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = string.Empty;
                    inventarBewegung.AhkBetrag = string.Empty;
                    // NAfa was assigned earlier in this block; this column 20 value is the one
                    // that stays.
                    inventarBewegung.NAfa = Convert.ToDouble(zeiles[20]);
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception ex)
                {
                    // Same OK and Cancel handling as the master step. Cancel ends only this step,
                    // and the addition, disposal and summary steps still run.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + inv1.Inventarnummer + Environment.NewLine +
                        "Bezeichnung: " + inv1.InventarBezeichnung + Environment.NewLine +
                        "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                         "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                         "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                         "Meldung: " + Environment.NewLine + ex.Message,
                        "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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
        /// Einlesen Anlagenbuchhaltung - BewegungZugang
        /// </summary>
        /// <param name="listeOriginalAnlagenInventarStamm"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Writes an addition movement of type 1300 for each asset with a non-zero column 15,
            // and counts each one in faktoren.Anzahl_Inventar_Zugang.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                #region Spalteninhalt ermitteln
                string[] zeiles;
                StringReader oRead;
                TextFieldParser oPars;
                try
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = true;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                catch (Exception)
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = false;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                #endregion

                Wirtschaftsgut inv1 = new Wirtschaftsgut();
                Inventarentwicklung invEtw = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                try
                {
                    inv1.Buchungskreis = 0;
                    long _lonkHilf = Convert.ToInt64(zeiles[0]);
                    string[] vU;
                    vU = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(_lonkHilf), faktoren.KrWechselAktiv).Split('.');
                    inv1.FibuKonto = Convert.ToInt64(vU[0]);
                    if (vU.Length > 1)
                    {
                        inv1.FibuKonto = Convert.ToInt64(vU[0]);
                    }
                    inv1.NEU_KontoNummernErweiternKonto(Convert.ToInt64(inv1.FibuKonto), faktoren);

                    inv1.WgId = zeiles[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    inv1.Inventarnummer = inv1.WgId;
                    inv1.InventarBezeichnung = zeiles[5].Replace(";", " ");

                    inv1.AKHKDatum = zeiles[9];
                    inv1.AKHKBeginnWj = Convert.ToDouble(zeiles[13]);
                    invEtw.Akhk_Zugang = Convert.ToDouble(zeiles[15]);
                    // Only assets with an addition in column 15 get an addition movement (1300),
                    // dated at the acquisition date.
                    if (invEtw.Akhk_Zugang == 0) //kein Zugang, dann ist kein Datensatz vorhanden
                    {
                        continue;
                    }

                    invEtw.Afa_Zugang = Convert.ToDouble(zeiles[20]);

                    inv1.NAfaWjEnd = Convert.ToDouble(zeiles[19]);
                    inventarBewegung.NAfa = inv1.NAfaWjEnd;
                    inv1.NAfaVj = 0; // Zugang = 0

                    // KontoNrNeu and BuchTxt carry the converted account and the description into
                    // the movement.
                    inventarBewegung.KontoNrNeu = inv1.FibuKonto;
                    inventarBewegung.BuchTxt = inv1.InventarBezeichnung;

                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = inv1.WgId;
                    inventarBewegung.BewegKey = "1";
                    // The date is column 9 as text, not a fiscal year boundary.
                    inventarBewegung.BewegDatum = inv1.AKHKDatum;
                    inventarBewegung.BewegArtNr = "1300";
                    inventarBewegung.BewegArtText = "\"Zugang plus\"";
                    inventarBewegung.IntNrBeweg = "1";
                    // Additions and disposals are marked e. Carry-forward, depreciation and
                    // summary movements are marked i.
                    inventarBewegung.KzIntExt = "e";
                    inventarBewegung.StWert = "0";
                    // Example: an addition of 2500 with this year's depreciation 300 gives
                    // AhkBetrag 2500, NAfa 300 and StWert 0.
                    inventarBewegung.AhkBetrag = invEtw.Akhk_Zugang.ToString();
                    inventarBewegung.NAfa = invEtw.Afa_Zugang;
                    if (invEtw.Akhk_Zugang != 0) //kein Zugang, dann ist kein Datensatz vorhanden
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        // The counter grows once per written movement and is not reset in this
                        // method.
                        faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                    }

                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + inv1.Inventarnummer + Environment.NewLine +
                        "Bezeichnung: " + inv1.InventarBezeichnung + Environment.NewLine +
                        "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                        "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                        "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                        "Meldung: " + Environment.NewLine + ex.Message,
                        "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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
        /// Einlesen Anlagenbuchhaltung - BewegungAbgang
        /// </summary>
        /// <param name="listeOriginalAnlagenInventarStamm"></param>
        /// <param name="listeOriginalAnlagenBewegung"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Writes a full-disposal movement of type 4100 for each asset with a non-zero column
            // 16. Its date is looked up in the anlbuch.csv lines.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                #region Spalteninhalt ermitteln
                string[] zeiles;
                StringReader oRead;
                TextFieldParser oPars;
                try
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = true;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                catch (Exception)
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = false;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                #endregion

                Wirtschaftsgut wg = new Wirtschaftsgut();
                Inventarentwicklung invEtw = new Inventarentwicklung();
                InventarBewegung enheit = new InventarBewegung();

                try
                {
                    wg.Buchungskreis = 0;
                    long _lonkHilf = Convert.ToInt64(zeiles[0]);
                    string[] vU;
                    vU = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(_lonkHilf), faktoren.KrWechselAktiv).Split('.');
                    wg.FibuKonto = Convert.ToInt64(vU[0]);
                    if (vU.Length > 1)
                    {
                        wg.FibuKonto = Convert.ToInt64(vU[0]);
                    }
                    wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);

                    wg.WgId = zeiles[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    wg.Inventarnummer = wg.WgId;
                    wg.InventarBezeichnung = zeiles[5].Replace(";", " ");

                    wg.AKHKDatum = zeiles[9];
                    wg.AKHKBeginnWj = Convert.ToDouble(zeiles[13]);
                    wg.NAfaWjEnd = Convert.ToDouble(zeiles[19]);

                    // Prior depreciation here is cost at year start minus the value at year start
                    // from column 22, without the corrections used in the master step. Example:
                    // 10000 - 6000 = 4000.
                    wg.NAfaVj = wg.AKHKBeginnWj - Convert.ToDouble(zeiles[22]);

                    invEtw.Akhk_Abgang = Convert.ToDouble(zeiles[16]);
                    // Only assets with a disposal in column 16 get a full-disposal movement
                    // (4100).
                    if (invEtw.Akhk_Abgang == 0) //kein Abgang, dann ist kein Datensatz vorhanden
                    {
                        continue;
                    }

                    invEtw.Afa_Abgang = Convert.ToDouble(zeiles[20]);

                    enheit.NAfa = wg.NAfaWjEnd;
                    enheit.KontoNrNeu = wg.FibuKonto;
                    enheit.BuchTxt = wg.InventarBezeichnung;

                    enheit.Buchungskreis = 0;
                    enheit.WgId = wg.WgId;
                    enheit.BewegKey = "1";
                    //Bewegung suchen
                    string test1 = zeiles[2];
                    // test1 is column 2 as parsed, before the slash removal applied to WgId. It is
                    // compared with the raw first field of the anlbuch.csv lines.
                    string test2 = "7";
                    // The loop also leaves out the last movement line, matching the empty trailing
                    // entry.
                    for (int z3 = 0; z3 < listeOriginalAnlagenBewegung.Count - 1; z3++)
                    {
                        // Movement lines are split on every semicolon without quote handling, and
                        // a line with fewer than eight fields throws into the empty catch. The
                        // first line whose column 0 equals the ID and whose column 6 equals 7
                        // supplies the date from column 7. Without a match, BewegDatum stays
                        // unset.
                        try
                        {
                            
                            if (test1 == listeOriginalAnlagenBewegung[z3].Split(';').ElementAt(0) && test2 == listeOriginalAnlagenBewegung[z3].Split(';').ElementAt(6))
                            {
                                enheit.BewegDatum = listeOriginalAnlagenBewegung[z3].Split(';').ElementAt(7);
                                break;
                            }

                        }
                        catch (Exception) { }
                    }
                    enheit.BewegArtNr = "4100";
                    enheit.BewegArtText = "\"Vollabgang\"";
                    enheit.IntNrBeweg = "1";
                    enheit.KzIntExt = "e";
                    // Book value and cost at year start describe what leaves the books. NAfa below
                    // adds prior and this year's depreciation.
                    enheit.StWert = Convert.ToDouble(zeiles[22]).ToString();
                    enheit.AhkBetrag = wg.AKHKBeginnWj.ToString();
                    // Disposed depreciation = prior depreciation + this year's, rounded to cents.
                    enheit.NAfa = Math.Round(wg.NAfaVj + invEtw.Afa_Abgang, 2);
                    // This test is always true here, since zero disposals were skipped above. The
                    // counter grows once per written movement.
                    if (invEtw.Akhk_Abgang != 0) //kein Abgang, dann ist kein Datensatz vorhanden
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(enheit);
                        faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                    }

                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wg.Inventarnummer + Environment.NewLine +
                        "Bezeichnung: " + wg.InventarBezeichnung + Environment.NewLine +
                        "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                        "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                        "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                        "Meldung: " + Environment.NewLine + Environment.NewLine + ex.Message,
                        "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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
        /// Einlesen Anlagenbuchhaltung - BewegungSumme
        /// </summary>
        /// <param name="listeOriginalAnlagenInventarStamm"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Writes one summary movement of type 8000 per successfully parsed asset, dated at
            // fiscal year end.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                #region Spalteninhalt ermitteln
                string[] zeiles;
                StringReader oRead;
                TextFieldParser oPars;
                try
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = true;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                catch (Exception)
                {
                    oRead = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    oPars = new TextFieldParser(oRead);
                    oPars.Delimiters = new string[] { ";" };
                    oPars.TextFieldType = FieldType.Delimited;
                    oPars.HasFieldsEnclosedInQuotes = false;
                    zeiles = oPars.ReadFields();
                    oPars.Dispose();
                    oRead.Dispose();
                    oRead = null;
                }
                #endregion

                Wirtschaftsgut wg = new Wirtschaftsgut();
                Inventarentwicklung invEtw = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                try
                {
                    wg.Buchungskreis = 0;
                    long _lonkHilf = Convert.ToInt64(zeiles[0]);
                    string[] vU;
                    vU = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(_lonkHilf), faktoren.KrWechselAktiv).Split('.');
                    wg.FibuKonto = Convert.ToInt64(vU[0]);
                    if (vU.Length > 1)
                    {
                        wg.FibuKonto = Convert.ToInt64(vU[0]);
                    }
                    wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);

                    inventarBewegung.KontoNrNeu = wg.FibuKonto;

                    wg.WgId = zeiles[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    wg.Inventarnummer = wg.WgId;
                    wg.InventarBezeichnung = zeiles[5].Replace(";", " ");

                    wg.AKHKDatum = zeiles[9];
                    wg.NAfaWjEnd = Convert.ToDouble(zeiles[19]);
                    wg.StWertWjBeg = Convert.ToDouble(zeiles[22]);
                    wg.StWertWjEnd = Convert.ToDouble(zeiles[21]);
                    wg.AKHKBeginnWj = Convert.ToDouble(zeiles[13]);
                    wg.AKHKEndeWj = Convert.ToDouble(zeiles[14]);

                    invEtw.Afa_Zugang = Convert.ToDouble(zeiles[20]);

                    inventarBewegung.BewegArtNr = "8000";
                    inventarBewegung.BewegArtText = "\"Summe\"";
                    // This flag is set only on the summary movement. No other movement built in
                    // this class sets it.
                    inventarBewegung.isAddison = true;
                    // Year-end summary movement (8000): value = book value at start minus this
                    // year's depreciation. For example 6000 - 1500 = 4500. With no cost at year
                    // start, the year-end book value is used instead.
                    inventarBewegung.StWert = (wg.StWertWjBeg - invEtw.Afa_Zugang).ToString(); //Restwert Begin - Afa = Zeitwert WjBeginn
                    // Example for the fallback: with AKHKBeginnWj 0 and a year-end value of 1800,
                    // StWert becomes 1800, whatever columns 22 and 20 hold.
                    if (wg.AKHKBeginnWj == 0) { inventarBewegung.StWert = wg.StWertWjEnd.ToString(); } //eingeschobenes Wj TFS14595 / 14635
                    // The summary carries cost at year end and accumulated depreciation at year
                    // end.
                    inventarBewegung.AhkBetrag = wg.AKHKEndeWj.ToString();
                    inventarBewegung.NAfa = wg.NAfaWjEnd;
                    // The summary carries no special depreciation and no funding value.
                    inventarBewegung.SAfa = 0;
                    inventarBewegung.FoerderErst = string.Empty;
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = wg.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = inventarBewegung.BewegArtNr;
                    inventarBewegung.BewegArtText = inventarBewegung.BewegArtText;
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.NAfa = inventarBewegung.NAfa;
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);

                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wg.Inventarnummer + Environment.NewLine +
                        "Bezeichnung: " + wg.InventarBezeichnung + Environment.NewLine +
                        "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                        "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                        "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                        "Meldung: " + Environment.NewLine + ex.Message,
                        "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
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

        #endregion

    }
}
