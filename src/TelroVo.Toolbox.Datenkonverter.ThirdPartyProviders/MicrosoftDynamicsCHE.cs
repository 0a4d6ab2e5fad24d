using System;
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Text;
using System.Globalization;
using Microsoft.VisualBasic.FileIO;
using SearchOption = System.IO.SearchOption;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    class MicrosoftDynamicsCHE : IThirdPartyProvider
    {

        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }

        public bool Automatically
        {
            get;
            set;
        }

        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        }

        public bool Buchungskreisverwaltung
        {
            get;
            set;
        }

        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        public Encoding encoding { get; set; } = Encoding.UTF8;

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
            get { return true; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }

        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        public bool FreieFelder
        {
            get { return false; }
        }

        public bool skipKonten_Standard
        {
            get { return false; }
        }

        public bool Praefix_Freischalten
        {
            get { return true; }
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
            get { return true; }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get { return 1; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 7; }
        }

        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }

        /// <summary>
        /// Überprüfung, ob die Analysedateinen einandner zugeordnet werden können.
        /// Buchungen & Index.xml (Provider CSV)
        /// </summary>
        /// <param name="FremdanbieterInfos"></param>
        /// <returns></returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The export counts as convertible only when one file is named exactly fibuposten.txt
            // and some file name contains "index"; the name check ignores case.
            bool blnOk = false;
            string strFB = "fibuposten.txt";
            string strIndex = "index";

            bool blnIndex = false;
            bool blnFB = false;

            foreach (string item in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(item);
                if (fi.Name.ToLower().Equals(strFB))
                    blnFB = true;

                if (fi.Name.ToLower().Contains(strIndex))
                    blnIndex = true;
            }

            // Non-short-circuit And; both flags are plain bools, so the result is the same as with
            // &&.
            if (blnFB & blnIndex)
                blnOk = true;

            return blnOk;
        }

        public List<string> EmbeddedProvider()
        {
            return new List<string>()
            {
                {"MicrosoftDynamicsCHE"},
                {"MicrosoftDynamicsLI"}
            };
        }

        public bool SetControls(string ProviderName)
        {
            bool blnOk = false;

            // The result of this first call is not used; the loop below calls the method again.

            // Only the provider names in the embedded list turn on this provider's controls; the
            // comparison is case sensitive.
            foreach (string Item in EmbeddedProvider())
            {
                if (Item == ProviderName)
                {
                    blnOk = true;
                    break;
                }
            }

            return blnOk;
        }

        /// <summary>
        /// Mandantenstammdaten anhand der XML-Datei und der Mandantenstamm Datei befüllt.
        /// </summary>
        /// <param thirdPartyProvidersImport="Provider">MicrosoftDynamics</param>
        /// <param name="path">Mandanten-Pfad Fremdanbieter (PathStart)</param>
        /// <returns>thirdPartyProvidersImport.Mandantenstamm = Enthält die Mandantendaten</returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var liste_Mandantenstamm = new List<Mandantenstamm>();

            FileInfo fi;
            Analyse eva = new Analyse();
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            string strIndex = "index.xml";
            string strMandant = "dtb_mandant2.csv";

            // Only manual detection runs the check of the selected folder; automatic detection
            // treats the folder as valid from the start.
            if (ErkennungArt == "manuell")
            {
                eva.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                // When the check fails and the user confirms the error dialog, an entry with an
                // empty client number is returned; on any other answer the method falls through
                // and adds the unchanged entry below.
                if (eva.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandantenstamm.Mandantennummer = string.Empty;

                    liste_Mandantenstamm.Add(mandantenstamm);
                    return liste_Mandantenstamm;
                }
            }
            else
            {
                List<string> allFiles = new List<string>();
                // The search pattern is used as given, and on Windows file name matching ignores
                // case, so Index.xml is found as well.
                allFiles = Directory.EnumerateFiles(PathZeitraum, strIndex.ToLower(), SearchOption.AllDirectories).ToList();
                // More than one index.xml below the chosen folder means several fiscal years were
                // selected; the entry is returned as failed with an empty client number so no year
                // is mixed with another.
                if (allFiles.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(allFiles.Count, NameDerKlasse.Split('.').Last()).ToString();
                    allFiles.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;

                    liste_Mandantenstamm.Add(mandantenstamm);
                    return liste_Mandantenstamm;
                }

                // The factors passed in are replaced by a new instance, so only Path_Import is set
                // for the field search and the caller's factors are not changed.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;

                DatenfelderErmitteln(strIndex, thirdPartyProvidersImport, faktoren);

                //Mandantendaten von der index.xml
                string DebitorenDatei = "debitor.txt";
                string KreditorenDatei = "kreditor.txt";
                string FibuPosten = "fibuposten.txt";

                string sandxXmlFileName = allFiles.FirstOrDefault();



                if (File.Exists(sandxXmlFileName))
                {
                    // 3. Verzeichnis in dem die Datei liegt
                    fi = new FileInfo(sandxXmlFileName);
                    string Ordnername = fi.Directory.Name;

                    List<string> listMDN = new List<string>();
                    //Exportdatei Laden
                    XmlDocument eXml = new XmlDocument();
                    eXml.Load(fi.FullName);

                    XmlNodeList nodelist = eXml.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (int i = 0; i < nodelist.Count; i++)
                    {
                        // Slashes are stripped so the closing tags read like opening tags;
                        // splitting on "<Name>", "<Location>" and "<Comment>" then leaves the name
                        // at index 1 and the location at index 3.
                        listMDN.Add(nodelist[i].InnerXml.Replace("/", ""));
                    }

                    //Bestimmung des Mandantennamen und dessen Bezeichnung aus der DataSupplier Sektion
                    for (int j = 0; j < listMDN.Count; j++)
                    {
                        // With several DataSupplier sections the last one wins, because every pass
                        // overwrites the same client entry. A section without these tags throws on
                        // the index and stops the method.
                        string[] separator = { "<Name>", "<Location>", "<Comment>" };
                        string[] strlist = listMDN[j].Split(separator, StringSplitOptions.None);

                        // The escaped ampersand is replaced by "und" so the client name carries no
                        // XML entity.
                        string Name1 = strlist[1].Replace("&amp;", "und");
                        string Ort = strlist[3];

                        mandantenstamm.Name1 = Name1;
                        mandantenstamm.Kurzbezeichnung = Name1;

                        mandantenstamm.Ort = Ort;
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }
                }
                //Wirtschaftsjahr aus der index.xml
                if (File.Exists(sandxXmlFileName))
                {
                    try
                    {
                        List<string> Dateien = new List<string>();
                        fi = new FileInfo(sandxXmlFileName);
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                        //Exportdatei Laden
                        XmlDocument eXml = new XmlDocument();
                        try
                        {
                            eXml.Load(fi.FullName);
                            XmlNodeList nodelist = eXml.DocumentElement.GetElementsByTagName("URL");

                            for (int j = 0; j < nodelist.Count; j++)
                            {
                                Dateien.Add(nodelist[j].InnerXml);
                            }

                            // Table URLs are sorted by name so the validity range of the first
                            // file in that order sets the fiscal year.
                            Dateien = Dateien.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {

                        }

                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> reihung_Zeitraum = new List<Zeitraum>();

                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.Load(fi.FullName);
                        XmlNodeList nodeList = xmlDoc.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            for (int j = 0; j < Dateien.Count; j++)
                            {
                                foreach (XmlNode node in nodeList)
                                {
                                    // A table without a URL element throws here; the outer catch
                                    // then stops the search and keeps the ranges found so far.
                                    if (node.SelectSingleNode("URL").InnerText == Dateien[j])
                                    {
                                        XmlNode Debitorenknoten = node.SelectSingleNode("Validity");
                                        if (Debitorenknoten != null)
                                        {
                                            try
                                            {
                                                // Only the first Validity child that has both From
                                                // and To is used for each file; children without
                                                // them are passed over.
                                                foreach (XmlNode childnode in Debitorenknoten.ChildNodes)
                                                {
                                                    zeitraum = new Zeitraum();
                                                    zeitraum.Datei = Dateien[j];

                                                    try
                                                    {
                                                        zeitraum.Anfang = childnode.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = childnode.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }

                                                    reihung_Zeitraum.Add(zeitraum);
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

                        List<string> listZeitraum = new List<string>();

                        // Only the first range is used, that of the first file in sorted order.
                        if (reihung_Zeitraum.Count > 0)
                        {
                            foreach (Zeitraum Item in reihung_Zeitraum)
                            {
                                listZeitraum.Add(Item.Anfang + ";" + Item.Ende);
                                break;
                            }

                            string[] ZR = listZeitraum[0].Split(';');

                            string[] dateFormats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                            DateTime parsedTime;

                            // Falls Wirtschaftsjahr gegeben ist in Formaten "dd/MM/yyyy", "M/d/yyyy h:mm tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm", ...
                            if (DateTime.TryParseExact(ZR[0], dateFormats, new CultureInfo("de-DE"), DateTimeStyles.None, out parsedTime))
                            {
                                mandantenstamm.WjBeginn = ZR[0];
                                mandantenstamm.WjBeginnTag = ZR[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = ZR[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = ZR[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEnde = ZR[1];
                                mandantenstamm.WjEndeTag = ZR[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = ZR[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = ZR[1].Substring(6, 4);
                            }
                            else // Falls Wirtschaftsjahr gegeben ist in Formaten "yyyy_MM_dd", ...
                            {
                                mandantenstamm.WjBeginnTag = ZR[0].Substring(6, 2);
                                mandantenstamm.WjBeginnMonat = ZR[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = ZR[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEndeTag = ZR[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = ZR[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = ZR[1].Substring(0, 4);
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
                //Mandantendaten von der sachkont*.txt
                try
                {

                    List<string> Dateien_SKR = new List<string>();
                    List<string> listDateisachkontenstueck = new List<string>();

                    // fibukonto.txt is searched first; only when it is missing is the ledger
                    // account file tried under its other name.
                    Dateien_SKR = Directory.EnumerateFiles(PathZeitraum, "fibukonto.txt", SearchOption.AllDirectories).ToList();

                    if (Dateien_SKR.Count == 0)
                    {
                        Dateien_SKR = Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), SearchOption.AllDirectories).ToList();
                    }

                    //SKR-Parameter anhand der Kontenbezeichnungen ermitteln
                    if (Dateien_SKR.Count > 0)
                    {
                        int posName = 1;
                        int posNr = 0;
                        int Pos;

                        // Name and number columns come from the ledger account layout; without
                        // them columns 1 and 0 are assumed, and "Nr." wins over "Nr" when both
                        // exist.
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out Pos))
                            posName = Pos;

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out Pos))
                            posNr = Pos;

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out Pos))
                            posNr = Pos;

                        // These lines feed the lookup of reference accounts by their account
                        // names.
                        listDateisachkontenstueck = File.ReadAllLines(Dateien_SKR[0], encoding).ToList();

                        string strBank = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "bank");
                        string strForderungen = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "ford lul");
                        string strGeldtransit = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "geldtransit");
                        string strKasse = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "kasse");
                        string strImmateriell = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "entgelt erworb konz");
                        string strEdv = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "edv-software");
                        // An account named EDV-Software replaces the intangible asset account
                        // found before, when both exist.
                        if (!string.IsNullOrEmpty(strEdv))
                            strImmateriell = strEdv;
                        string strEroeffnung = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "bilanzeroeffnungskonto");
                        string strVerbindlichkeiten = SachkontoErmitteln(listDateisachkontenstueck, posName, posNr, "verbdlk lul");

                        mandantenstamm.SkrParameter(mandantenstamm, strBank, strForderungen, strGeldtransit, strKasse, strImmateriell, strEroeffnung, strVerbindlichkeiten);

                        // When a length for the ledger accounts could be worked out, it is marked
                        // as derived rather than entered.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    List<string> EXTF_FILES = new List<string>();
                    List<string> lines = new List<string>();
                    List<int> iLengthUK = new List<int>();
                    List<int> iLengthPK = new List<int>();
                    List<int> iLength = new List<int>();



                    EXTF_FILES.Clear();
                    EXTF_FILES = Directory.EnumerateFiles(PathZeitraum, DebitorenDatei.ToLower(), SearchOption.AllDirectories).ToList();
                    if (EXTF_FILES.Count > 0)
                    {
                        lines = new List<string>();
                        lines = File.ReadAllLines(EXTF_FILES[0], encoding).ToList();


                        for (int i = 0; i < lines.Count; i++)
                        {
                            // Leading zeros are removed by going through double. Example: "00123"
                            // gives length 3. Text that is not a number keeps its full length.
                            string ppk = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty); ;

                            double outValue;
                            if (double.TryParse(ppk, out outValue))
                            {
                                ppk = outValue.ToString();
                            }

                            iLengthPK.Add(ppk.Length);
                            iLength.Add(ppk.Length);
                        }
                    }

                    EXTF_FILES.Clear();
                    lines.Clear();

                    EXTF_FILES = Directory.EnumerateFiles(PathZeitraum, KreditorenDatei.ToLower(), SearchOption.AllDirectories).ToList();
                    if (EXTF_FILES.Count > 0)
                    {
                        lines = new List<string>();
                        lines = File.ReadAllLines(EXTF_FILES[0], encoding).ToList();

                        for (int i = 0; i < lines.Count; i++)
                        {
                            string ppk = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty); ;

                            double outValue;
                            if (double.TryParse(ppk, out outValue))
                            {
                                ppk = outValue.ToString();
                            }

                            iLengthUK.Add(ppk.Length);
                            iLength.Add(ppk.Length);
                        }
                    }

                    // The person account lengths are derived from the first column of debitor.txt
                    // and kreditor.txt; if that fails the entry is returned with an empty client
                    // number.
                    mandantenstamm.Personen_Laengen(mandantenstamm, iLengthPK, iLengthUK, iLength);

                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;

                        liste_Mandantenstamm.Add(mandantenstamm);
                        return liste_Mandantenstamm;
                    }

                    // Person accounts shorter than five digits cannot be moved by putting a prefix
                    // in front, so the user must confirm; No returns an empty client entry.
                    if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Information) != DialogResult.Yes)
                        {
                            EXTF_FILES.Clear();
                            iLengthPK.Clear();
                            iLengthUK.Clear();
                            iLength.Clear();

                            Dateien_SKR.Clear();
                            listDateisachkontenstueck.Clear();

                            lines.Clear();

                            mandantenstamm = new Mandantenstamm();

                            liste_Mandantenstamm.Add(mandantenstamm);
                            return liste_Mandantenstamm;
                        }
                    }

                    EXTF_FILES.Clear();
                    iLengthPK.Clear();
                    iLengthUK.Clear();
                    iLength.Clear();

                    Dateien_SKR.Clear();
                    listDateisachkontenstueck.Clear();

                    lines.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }



                //Mandanten Stamm Files

                var manda_DTA_Mandant_Files = Directory.EnumerateFiles(PathZeitraum, strMandant, SearchOption.AllDirectories).ToList();

                if (manda_DTA_Mandant_Files.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, manda_DTA_Mandant_Files);
                }

            }
            liste_Mandantenstamm.Add(mandantenstamm);

            return liste_Mandantenstamm;
        }

        /// <summary>
        /// Kontonummer des ersten Sachkontos ermitteln, dessen Bezeichnung mit dem Suchbegriff beginnt
        /// </summary>
        /// <returns>Kontonummer oder leerer String</returns>
        private string SachkontoErmitteln(List<string> zeilen, int posName, int posNr, string suchbegriff)
        {
            foreach (string zeile in zeilen)
            {
                string[] felder = zeile.Split(';');

                // Total lines are skipped by column 1, and headings or range totals by column 2,
                // before the name is compared.
                if (felder[1].Replace("\"", string.Empty).ToLower().Contains("summe"))
                    continue;

                if (felder.Length > 2)
                {
                    string art = felder[2].Replace("\"", string.Empty).ToLower();
                    if (art.Contains("summe") || art.Contains("ueberschrift") || art.Contains("bis-summe") || art.Contains("von-summe"))
                        continue;
                }

                // The first account whose name starts with the search term wins. The account
                // number is turned into Int64, which drops leading zeros; a number that is not
                // whole throws out of this method.
                if (felder[posName].Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith(suchbegriff))
                {
                    string konto = felder[posNr].Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                    return Convert.ToString(Convert.ToInt64(konto));
                }
            }

            return string.Empty;
        }

        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            Kontenrahmen kontenrahmen_Neu)
        {
            // The balance check dictionary is shared by ledger, debtor and creditor balances and
            // is keyed by the converted account number, so the same number in two ledgers is added
            // together.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            FileInfo fi;
            string CSV_Debitoren = string.Empty;
            string CSV_Kreditoren = string.Empty;
            string CSV_Fibukonto = string.Empty;
            string CSV_Buchungen = string.Empty;

            string DebitorenDatei = "debitor.txt";
            string KreditorenDatei = "kreditor.txt";
            string FibuKonto = "fibukonto.txt";
            string FibuPosten = "fibuposten.txt";

            List<string> EXTF_FILES = new List<string>();

            // Files are matched by name in lower case with blanks removed; a file type only counts
            // when its checkbox in the factors is set, and if a name occurs more than once the
            // last one found wins.
            EXTF_FILES = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories).ToList();


            foreach (string file in EXTF_FILES)
            {
                fi = new FileInfo(file);
                string fName = fi.Name.ToLower().Replace(" ", string.Empty);

                if (fName.Equals(DebitorenDatei))
                {
                    if (faktoren.Chk_Debitoren)
                        CSV_Debitoren = fi.FullName;
                }
                else if (fName.Equals(KreditorenDatei))
                {
                    if (faktoren.Chk_Kreditoren)
                        CSV_Kreditoren = fi.FullName;
                }
                else if (fName.Equals(FibuKonto))
                {
                    if (faktoren.Chk_Sachkonten)
                        CSV_Fibukonto = fi.FullName;
                }
                else if (fName.Equals(FibuPosten))
                {
                    if (faktoren.Chk_Buchungen)
                        CSV_Buchungen = fi.FullName;
                }
            }

            // The field positions are taken from index.xml again here because the dictionaries on
            // this import object are new and the ones filled while reading the client master data
            // are not reused.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            // The collective account pass over the postings must run before the masters: it fills
            // Dict_Verdichtung for debtors and creditors and the skip list that the ledger
            // balances and the postings then use.
            if (!string.IsNullOrEmpty(CSV_Buchungen))
            {
                Verdichtungen1(CSV_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(CSV_Fibukonto))
            {
                Sachkontenstamm(CSV_Fibukonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(CSV_Debitoren))
            {
                Debitorenstamm(CSV_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(CSV_Kreditoren))
            {
                Kreditorenstamm(CSV_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(CSV_Buchungen))
            {
                Buchungen_Sachkonten_Only_Bsl4(CSV_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                // The balance check against the postings runs only when postings were imported.
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
        }

        /// <summary>
        /// Datenfelder anhand der Analysedateien ermitteln
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All four field dictionaries are replaced, so a missing or unreadable index.xml
            // leaves them empty and every later TryGetValue fails, which skips all lines.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();


         


            string strIndex = "index.xml";

            List<string> allFiles = new List<string>();

            allFiles = Directory.EnumerateFiles(faktoren.Path_Import, strIndex.ToLower(), SearchOption.AllDirectories).ToList();
            if (allFiles.Count > 0)
            {



                // The field layout is read from the folder of the first index.xml found anywhere
                // below the import path; any further index.xml files are ignored here.
                DirectoryInfo di = new DirectoryInfo(allFiles.First());
                di = di.Parent;

                if (File.Exists(Path.Combine(di.FullName, strIndex)))
                {
                    //Datenfelder Debitoren aus der index.xml

                    // alle "Media" Knoten in einen NodeList ablegen (Ist notwendig, da sich die Verzeichnisse teils untercheiden)
                    XmlDocument eXml2 = new XmlDocument();
                    try
                    {
                        eXml2.Load(Path.Combine(di.FullName, strIndex));

                        // Each table is matched by its URL against the four file names in lower
                        // case; the field position is the child index inside VariableLength,
                        // counting every child node even when it has no name.
                        foreach (XmlNode n in eXml2.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((n.SelectSingleNode("URL").InnerText??"").ToLower().Equals("debitor.txt"))
                            {
                                // Table Knoten Debitor.txt ablegen 
                                XmlNode Table_Knoten = n.SelectSingleNode("VariableLength");

                                // Die einzelnen Datenfelder ausselektieren
                                try
                                {
                                    int Position = 0;
                                    foreach (XmlNode node in Table_Knoten.ChildNodes)
                                    {

                                        Datenfeld data_Table = new Datenfeld();

                                        try
                                        {
                                            // Dots are removed from the field names, so "Nr."
                                            // becomes "Nr"; the ledger account table keeps its
                                            // names unchanged, which is why "Nr" and "Nr." are
                                            // both looked up elsewhere.
                                            data_Table.Feld = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            data_Table.Description = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // When a field name occurs twice, the first position is
                                        // kept, but the counter still moves on so later fields
                                        // keep their true column number.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(data_Table.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(data_Table.Description, Position);
                                        }

                                        Position++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }



                            if ((n.SelectSingleNode("URL").InnerText??"").ToLower().Equals("kreditor.txt"))
                            {
                                // Table Knoten Kreditor.txt ablegen 
                                XmlNode Table_Knoten = n.SelectSingleNode("VariableLength");

                                // Die einzelnen Datenfelder ausselektieren
                                try
                                {
                                    int Position = 0;
                                    foreach (XmlNode node in Table_Knoten.ChildNodes)
                                    {

                                        Datenfeld data_Table = new Datenfeld();

                                        try
                                        {
                                            data_Table.Feld = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            data_Table.Description = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(data_Table.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(data_Table.Description, Position);
                                        }

                                        Position++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            if ((n.SelectSingleNode("URL").InnerText??"").ToLower().Equals("fibukonto.txt"))
                            {
                                // Table Knoten SACHKONTEN.txt ablegen 
                                XmlNode Table_Knoten = n.SelectSingleNode("VariableLength");

                                // Die einzelnen Datenfelder ausselektieren
                                try
                                {
                                    int Position = 0;
                                    foreach (XmlNode node in Table_Knoten.ChildNodes)
                                    {

                                        Datenfeld data_Table = new Datenfeld();
                                        try
                                        {
                                            data_Table.Feld = node.SelectSingleNode("Name").InnerText;
                                            data_Table.Description = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(data_Table.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(data_Table.Description, Position);
                                        }


                                        Position++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            if ((n.SelectSingleNode("URL").InnerText??"").ToLower().Equals("fibuposten.txt"))
                            {
                                // Table Knoten Buchungen.txt ablegen 
                                XmlNode Table_Knoten = n.SelectSingleNode("VariableLength");

                                // Die einzelnen Datenfelder ausselektieren
                                try
                                {
                                    int Position = 0;
                                    foreach (XmlNode node in Table_Knoten.ChildNodes)
                                    {

                                        Datenfeld data_Table = new Datenfeld();

                                        try
                                        {
                                            data_Table.Feld = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            data_Table.Description = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);

                                            // Two spellings of the VAT field names are mapped to
                                            // one form so that the lookups for
                                            // MwStProduktbuchungsgruppe and
                                            // MwStGeschaeftsbuchungsgruppe find them.
                                            if (data_Table.Description.Equals("MWSTProduktbuchungsgruppe"))
                                            {
                                                data_Table.Feld = "MwStProduktbuchungsgruppe";
                                                data_Table.Description = "MwStProduktbuchungsgruppe";
                                            }
                                            else if (data_Table.Description.Equals("MWSTGeschaeftsbuchungsgruppe"))
                                            {
                                                data_Table.Feld = "MwStGeschaeftsbuchungsgruppe";
                                                data_Table.Description = "MwStGeschaeftsbuchungsgruppe";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(data_Table.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(data_Table.Description, Position);
                                        }
                                        Position++;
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
                        MessageBox.Show(ex.Message + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                bool blnBudatum, blnGKArt, blnTransNr, blnBelegNr;
                blnBudatum = true;
                blnGKArt = true;
                blnTransNr = true;
                blnBelegNr = true;

                string strAlert = string.Empty;

                // Missing key fields of the postings only raise a warning; the import continues
                // and the lines concerned are built without those values or dropped.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    blnBudatum = false;
                    strAlert += "Buchungen Sachkonten haben kein Feld => Belegdatum\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    blnTransNr = false;
                    strAlert += "\r\n" + "Buchungen Sachkonten haben kein Feld => Transkationsnummer" + "\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    blnGKArt = false;
                    strAlert += "\r\n" + "Buchungen Sachkonten haben kein Feld => Herkunftsart" + "\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    blnBelegNr = false;
                    strAlert += "\r\n" + "Buchungen Sachkonten haben kein Feld => Herkunftsnr" + "\r\n";
                }

                // Missing MwStProduktbuchungsgruppe or GlobalerDimensionscode1 sets the same flag
                // as a missing Herkunftsnr, so any of them shows the warning.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    blnBelegNr = false;
                    strAlert += "\r\n" + "Buchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe" + "\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    blnBelegNr = false;
                    strAlert += "\r\n" + "Buchungen Sachkonten haben kein Feld => GlobalerDimensionscode1" + "\r\n";
                }

                if (!blnBudatum || !blnTransNr || !blnGKArt || !blnBelegNr)
                {
                    MessageBox.Show(strAlert + "\r\n\r\nBitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                allFiles.Clear();
            }
        }

        /// <summary>
        /// Ermitteln der fünffaches Verdichtungskonten bei 4-Stellen Personenkonten
        /// </summary>
        /// <param thirdPartyProvidersImport="file">FIBUposten path</param>
        private void Verdichtungen1(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");
            List<Buchung> list = new List<Buchung>();

            int iCounter = 0;

            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();
                // Reading stops at the first empty line, not only at end of file; any postings
                // after a blank line are never read. The posting import below uses the same rule.
                while (!string.IsNullOrEmpty(line))
                {
                    iCounter++;
                    Buchung b = new Buchung();
                    string[] sa;
                    string strDK_PK = string.Empty;

                    StringReader stringReader;
                    try
                    {
                        // The line is read first with quote handling; if that throws, it is read
                        // again with quotes treated as plain text so lines with unbalanced quotes
                        // still split on the semicolon.
                        stringReader = new StringReader(line);
                        using (var reader2 = new TextFieldParser(stringReader))
                        {
                            reader2.Delimiters = new string[] { ";" };
                            reader2.TextFieldType = FieldType.Delimited;
                            reader2.HasFieldsEnclosedInQuotes = true;

                            sa = reader2.ReadFields();
                        }

                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception)
                    {
                        stringReader = new StringReader(line);
                        using (var reader2 = new TextFieldParser(stringReader))
                        {
                            reader2.Delimiters = new string[] { ";" };
                            reader2.TextFieldType = FieldType.Delimited;
                            reader2.HasFieldsEnclosedInQuotes = false;

                            sa = reader2.ReadFields();
                        }

                        stringReader.Dispose();
                        stringReader = null;
                    }

                    try
                    {
                        //Herkunftskennzeichen debitor, kreditor oder Fibu
                        int Pos;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out Pos))
                        {
                            // Only postings whose origin type is Debitor or Kreditor feed the
                            // collective account search; every other line is skipped at once.
                            b.Herkunftskz = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                //MWSTProduktbuchungsgruppe
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out Pos))
                                {
                                    b.BU_FREIESFELD1 = sa[Pos].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                    // A line qualifies only when both MwStProduktbuchungsgruppe
                                    // and GlobalerDimensionscode1 are empty and the counter
                                    // account type is neither Debitor nor Kreditor, so only the
                                    // person's own clearing line against a ledger account is used.
                                    if (string.IsNullOrEmpty(b.BU_FREIESFELD1) && thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out Pos))
                                    {
                                        b.AltGegenkonto = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                        double value;

                                        // The prefix is put in front before the mapping is stored,
                                        // the same order the debtor and creditor masters use for
                                        // AltKonto; changing one side alone breaks the lookup.
                                        if (faktoren.Praefix_Personen_Voranstellen)
                                        {
                                            if (b.Herkunftskz.ToLower().Equals("debitor"))
                                            {
                                                b.AltGegenkonto = faktoren.Praefix_Debitor + b.AltGegenkonto;
                                            }
                                            else
                                            {
                                                b.AltGegenkonto = faktoren.Praefix_Kreditor + b.AltGegenkonto;
                                            }
                                        }

                                        // Numeric person numbers are run through double and back
                                        // so that leading zeros vanish. Example: "00123" becomes
                                        // "123". Debtor and creditor masters normalise the same
                                        // way so the keys of Dict_Verdichtung match.
                                        if (double.TryParse(b.AltGegenkonto, out value))
                                        {
                                            b.AltGegenkonto = value.ToString();
                                        }
                                        b.GEGENKONTO = b.AltGegenkonto;

                                        string gegenkonto;

                                        if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                        {
                                            if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(b.GEGENKONTO, out gegenkonto))
                                            {
                                                b.GEGENKONTO = gegenkonto;
                                            }
                                        }
                                        //Transaktionsnummer

                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out Pos))
                                        {
                                            b.SortNumber = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out Pos))
                                            {
                                                b.BU_FREIESFELD2 = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                if (string.IsNullOrEmpty(b.BU_FREIESFELD2) && thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out Pos))
                                                {
                                                    strDK_PK = sa[Pos].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                    if (strDK_PK.ToLower() != "debitor" & strDK_PK.ToLower() != "kreditor")
                                                    {
                                                        //Verdichtungskonto
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out Pos))
                                                        {
                                                            b.AltKonto = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                            if (!string.IsNullOrEmpty(b.AltKonto))
                                                            {
                                                                double SK_num;
                                                                if (double.TryParse(b.AltKonto, out SK_num))
                                                                {
                                                                    b.AltKonto = SK_num.ToString();
                                                                }

                                                                //Betrag
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out Pos))
                                                                {
                                                                    // The amount is parsed with German culture, so a
                                                                    // comma is the decimal separator. Example:
                                                                    // "1.234,50" gives 1234.5.
                                                                    b.BETRAG = Convert.ToDouble(sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                                                                    list.Add(b);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Any error in one line, such as an index beyond the field count or an
                        // amount that cannot be converted, drops only that line.
                        line = reader.ReadLine();
                        continue;
                    }

                    line = reader.ReadLine();
                }
            }

            // The collected person lines are passed on to work out the collective accounts.
            Verdichtungen2(list, kontenrahmen_Alt);
        }

        /// <summary>
        /// Verdichtungskonten bei 4-Stellen Personenkonten
        /// </summary>
        /// <param thirdPartyProvidersImport="list">List<Buchung></param>
        private void Verdichtungen2(List<Buchung> list, Kontenrahmen kontenrahmen_Alt)
        {
            // Both the collective mapping and the skip list are rebuilt from scratch on every
            // call, so this must run before the debtor, creditor and ledger reads that look them
            // up.
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // Postings are grouped by transaction number; one transaction can carry several person
            // lines, and the group size decides how the collective account is chosen.
            foreach (var group in list.GroupBy(b => b.SortNumber))
            {
                int Count = group.Count();
                switch (Count)
                {
                    case 0:
                        break;
                    case 1:
                        Buchung buchung1 = new Buchung();
                        buchung1 = group.First();

                        // Single-posting group: the Sachkontonr becomes the collective account of
                        // the person, unless it starts with 15, 177, 21 or 26; those prefixes are
                        // never used as collective accounts, and a later posting for the same
                        // person never replaces an earlier one because only the first key is kept.
                        if (!buchung1.AltKonto.StartsWith("15") && !buchung1.AltKonto.StartsWith("177")
                            && !buchung1.AltKonto.StartsWith("21") && !buchung1.AltKonto.StartsWith("26"))
                        {
                            if (!Dict_Verdichtung.ContainsKey(buchung1.AltGegenkonto))
                            {
                                Dict_Verdichtung.Add(buchung1.AltGegenkonto, buchung1.AltKonto);
                            }

                            // Every account chosen as collective account is put on the skip list;
                            // the ledger balance list and the posting import then leave that
                            // account out so the amounts are not carried twice.
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung1.AltKonto))
                            {
                                kontenrahmen_Alt.dictSkipkonten.Add(buchung1.AltKonto, 0);
                            }
                        }
                        break;
                    default:
                        List<Buchung> liste = new List<Buchung>();
                        foreach (var item in group)
                        {
                            liste.Add(item);
                        }

                        try
                        {
                            // With several lines in one transaction the line with the highest
                            // numeric counter account wins, and on equal accounts the one with the
                            // largest absolute amount. Example: counter accounts 10020 and 10010
                            // give 10020. A non-numeric person number throws here and leads to the
                            // dialog below.
                            liste = liste.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO)).ThenByDescending(b => Math.Abs(b.BETRAG)).ToList();
                        }
                        catch (Exception ex)
                        {
                            switch (MessageBox.Show(ex.Message + "\r\n\r\nEs sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?\r\n\r\nOK = Nächster Datensatz\r\n\r\nAbbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                            {
                                case DialogResult.OK:
                                    // OK skips only this transaction group; Cancel leaves the
                                    // method, so the collective mapping stays partly filled and
                                    // the list is not cleared.
                                    continue;
                                case DialogResult.Cancel:
                                    return;
                                default:
                                    break;
                            }
                        }

                        buchung1 = new Buchung();
                        buchung1 = liste.First();

                        if (!buchung1.AltKonto.StartsWith("15") && !buchung1.AltKonto.StartsWith("177")
                            && !buchung1.AltKonto.StartsWith("21") && !buchung1.AltKonto.StartsWith("26"))
                        {
                            if (!Dict_Verdichtung.ContainsKey(buchung1.AltGegenkonto))
                            {
                                Dict_Verdichtung.Add(buchung1.AltGegenkonto, buchung1.AltKonto);
                            }

                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung1.AltKonto))
                            {
                                // In the multi-line case an account starting with 4 still becomes
                                // a collective account but is kept off the skip list, so its
                                // balances and postings are still imported; the single-line case
                                // has no such exception.
                                if (!buchung1.AltKonto.StartsWith("4"))
                                {
                                    kontenrahmen_Alt.dictSkipkonten.Add(buchung1.AltKonto, 0);
                                }
                            }
                        }
                        break;
                }
            }

            list.Clear();
        }

        /// <summary>
        /// Debitorenstamm einlesen
        /// </summary>
        /// <param thirdPartyProvidersImport="path">debitor.txt</param>
        /// <returns>Mandantenstamm.ListeStammDebitoren &
        /// Mandantenstamm.ListeSaldenDebitoren</returns>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // Lines are split on semicolons; each element is one column in the order of the debtor
            // layout from index.xml.
            List<string[]> lines = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int iCounter = 0;

            foreach (var elements in lines)
            {
                Personenkonto p = new Personenkonto();
                Saldo saldo = new Saldo();
                iCounter++;

                try
                {
                    //Generische Felder
                    p.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    p.MANDANT = faktoren.Mandant_Nummer_Neu;


                    int Pos;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out Pos))
                    {
                        // The prefix comes before the number is normalised. Example: prefix 1 and
                        // "00123" give "100123"; with no prefix the zeros are dropped and "123" is
                        // left.
                        p.AltKonto = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            p.AltKonto = faktoren.Praefix_Debitor + p.AltKonto;
                        }

                        double outValue;
                        if (double.TryParse(p.AltKonto, out outValue))
                        {
                            p.AltKonto = outValue.ToString();
                        }

                        // The converted account must be numeric; without a chart change a
                        // non-numeric account is rejected and listed, with a chart change it is
                        // dropped silently.
                        p.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten((p.AltKonto), faktoren.KrWechselAktiv);


                        double x;
                        if (!double.TryParse(p.KONTO, out x))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                p.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                continue;
                            }

                            if (faktoren.KrWechselAktiv)
                                continue;
                        }
                        else
                        {
                            // A multiplier above 1 widens the account. Example: 12345 times 10
                            // gives 123450. The result must lie within the debtor range of the new
                            // chart, or the user can list it and go on (OK) or stop the import.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                p.KONTO = Convert.ToString(Convert.ToInt64(p.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            //v3.14.1.0
                            if (Convert.ToInt64(p.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(p.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (p.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Without a number column in the layout no debtor is built.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out Pos))
                    {
                        p.KURZBEZ = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        p.BEZEICHNUNG = p.KURZBEZ;

                        if (string.IsNullOrEmpty(p.KURZBEZ))
                        {
                            p.KURZBEZ = "automatische Anlage";
                            p.BEZEICHNUNG = p.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out Pos))
                    {
                        p.BEZEICHNUNG2 = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out Pos))
                    {
                        p.STRASSE = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out Pos))
                    {
                        p.PLZ = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out Pos))
                    {
                        p.ORT = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out Pos))
                    {
                        // Every "DE" in the country text is shortened to "D"; the ISO code keeps
                        // the original two letters.
                        p.LAND = elements[Pos].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            p.LandIsoCode = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    // Both spellings of the country field name are checked; when both exist the
                    // second one overwrites.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out Pos))
                    {
                        p.LAND = elements[Pos].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            p.LandIsoCode = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out Pos))
                    {
                        p.TELEFON1 = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out Pos))
                    {
                        p.EMAIL = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out Pos))
                    {
                        p.USTID = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }


                    //Verdichtungsweisen einsetzen
                    string Verdichtungskonto = string.Empty;

                    // The collective account comes from the posting pass by the old account with
                    // the prefix, so the same prefix setting must be active in both places.
                    if (Dict_Verdichtung.ContainsKey(p.AltKonto))
                    {
                        Verdichtungskonto = Dict_Verdichtung[p.AltKonto];
                    }

                    p.VERDICHTKONTO = Verdichtungskonto;

                    if (!string.IsNullOrEmpty(p.VERDICHTKONTO))
                    {
                        p.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(p.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        // A collective account that is not numeric after conversion throws and
                        // ends up in the error dialog for this line.
                        p.VerdichtungskontoErweitern(Convert.ToInt64(p.VERDICHTKONTO), faktoren);
                    }

                    p.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(p);
                    //Saldenliste
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out Pos))
                    {
                        //Saldenliste
                        saldo.AltKonto = p.AltKonto;
                        saldo.KONTO = p.KONTO;
                        saldo.BEZEICHNUNG = p.KURZBEZ;
                        // The yearly movement is parsed with the current culture and rounded to
                        // two places; a negative value goes to credit, otherwise to debit.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);

                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * (-1);
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;

                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // When the converted account was already seen, its amounts are added to
                        // the existing balance rather than adding a second row; the check shares
                        // keys with ledger and creditor balances, so a clash with another ledger
                        // is added to the balance found in this list, or not at all.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double abgleich = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = abgleich + saldo.EndSaldo;

                            Saldo s = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                            if (s != null)
                            {
                                s.EbSoll += saldo.EbSoll;
                                s.EbHaben += saldo.EbHaben;
                                s.EbSaldo += saldo.EbSaldo;
                                s.JvkzSoll += saldo.JvkzSoll;
                                s.JvkZHaben += saldo.JvkZHaben;
                                s.EndSaldo += saldo.EndSaldo;
                                s.Soll01 += saldo.Soll01;
                                s.Soll02 += saldo.Soll02;
                                s.Soll03 += saldo.Soll03;
                                s.Soll04 += saldo.Soll04;
                                s.Soll05 += saldo.Soll05;
                                s.Soll06 += saldo.Soll06;
                                s.Soll07 += saldo.Soll07;
                                s.Soll08 += saldo.Soll08;
                                s.Soll09 += saldo.Soll09;
                                s.Soll10 += saldo.Soll10;
                                s.Soll11 += saldo.Soll11;
                                s.Soll12 += saldo.Soll12;
                                s.Soll13 += saldo.Soll13;
                                s.Soll14 += saldo.Soll14;
                                s.Haben01 += saldo.Haben01;
                                s.Haben02 += saldo.Haben02;
                                s.Haben03 += saldo.Haben03;
                                s.Haben04 += saldo.Haben04;
                                s.Haben05 += saldo.Haben05;
                                s.Haben06 += saldo.Haben06;
                                s.Haben07 += saldo.Haben07;
                                s.Haben08 += saldo.Haben08;
                                s.Haben09 += saldo.Haben09;
                                s.Haben10 += saldo.Haben10;
                                s.Haben11 += saldo.Haben11;
                                s.Haben12 += saldo.Haben12;
                                s.Haben13 += saldo.Haben13;
                                s.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // OK skips this line; anything else leaves the method without sorting the
                    // lists.
                    if (p.ErrorResult(ex, iCounter).ToString() == DialogResult.OK.ToString())
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            lines.Clear();

            // Balances are sorted by numeric account; a non-numeric account throws here because
            // this sort has no catch, unlike the master list below.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Kreditorenstamm einlesen
        /// </summary>
        /// <param thirdPartyProvidersImport="path">kreditor.txt</param>
        /// <returns>Mandantenstamm.ListeStammKreditoren &
        /// Mandantenstamm.ListeSaldenKreditoren</returns>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int iCounter = 0;

            foreach (var elements in lines)
            {
                Personenkonto p = new Personenkonto();
                Saldo saldo = new Saldo();
                iCounter++;

                try
                {
                    //Generische Felder
                    p.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    p.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int Pos;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out Pos))
                    {
                        p.AltKonto = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            p.AltKonto = faktoren.Praefix_Kreditor + p.AltKonto;
                        }

                        double outValue;
                        if (double.TryParse(p.AltKonto, out outValue))
                        {
                            p.AltKonto = outValue.ToString();
                        }

                        p.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten((p.AltKonto), faktoren.KrWechselAktiv);

                        double x;
                        if (!double.TryParse(p.KONTO, out x))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                p.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                continue;
                            }

                            if (faktoren.KrWechselAktiv)
                                continue;
                        }
                        else
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                p.KONTO = Convert.ToString(Convert.ToInt64(p.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            //v3.14.1.0
                            if (Convert.ToInt64(p.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(p.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (p.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out Pos))
                    {
                        p.KURZBEZ = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        p.BEZEICHNUNG = p.KURZBEZ;

                        if (string.IsNullOrEmpty(p.KURZBEZ))
                        {
                            p.KURZBEZ = "automatische Anlage";
                            p.BEZEICHNUNG = p.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out Pos))
                    {
                        p.BEZEICHNUNG2 = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out Pos))
                    {
                        p.STRASSE = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out Pos))
                    {
                        p.PLZ = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out Pos))
                    {
                        p.ORT = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out Pos))
                    {
                        p.LAND = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            p.LandIsoCode = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out Pos))
                    {
                        p.LAND = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            p.LandIsoCode = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out Pos))
                    {
                        p.TELEFON1 = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out Pos))
                    {
                        p.EMAIL = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out Pos))
                    {
                        p.USTID = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    //Verdichtungsweisen einsetzen
                    string Verdichtungskonto = string.Empty;
                    if (Dict_Verdichtung.ContainsKey(p.AltKonto))
                    {
                        Verdichtungskonto = Dict_Verdichtung[p.AltKonto];
                    }

                    p.VERDICHTKONTO = Verdichtungskonto;

                    if (!string.IsNullOrEmpty(p.VERDICHTKONTO))
                    {
                        p.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(p.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        p.VerdichtungskontoErweitern(Convert.ToInt64(p.VERDICHTKONTO), faktoren);
                    }

                    p.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(p);

                    //Saldenliste
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out Pos))
                    {
                        saldo.AltKonto = p.AltKonto;
                        saldo.KONTO = p.KONTO;
                        saldo.BEZEICHNUNG = p.KURZBEZ;
                        // Creditor movement is negated before the split, so a positive file value
                        // lands on the credit side. Example: 250.00 becomes JvkZHaben 250.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()) * (-1), 2);

                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * (-1);
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double abgleich = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = abgleich + saldo.EndSaldo;

                            Saldo s = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                            if (s != null)
                            {
                                s.EbSoll += saldo.EbSoll;
                                s.EbHaben += saldo.EbHaben;
                                s.EbSaldo += saldo.EbSaldo;
                                s.JvkzSoll += saldo.JvkzSoll;
                                s.JvkZHaben += saldo.JvkZHaben;
                                s.EndSaldo += saldo.EndSaldo;
                                s.Soll01 += saldo.Soll01;
                                s.Soll02 += saldo.Soll02;
                                s.Soll03 += saldo.Soll03;
                                s.Soll04 += saldo.Soll04;
                                s.Soll05 += saldo.Soll05;
                                s.Soll06 += saldo.Soll06;
                                s.Soll07 += saldo.Soll07;
                                s.Soll08 += saldo.Soll08;
                                s.Soll09 += saldo.Soll09;
                                s.Soll10 += saldo.Soll10;
                                s.Soll11 += saldo.Soll11;
                                s.Soll12 += saldo.Soll12;
                                s.Soll13 += saldo.Soll13;
                                s.Soll14 += saldo.Soll14;
                                s.Haben01 += saldo.Haben01;
                                s.Haben02 += saldo.Haben02;
                                s.Haben03 += saldo.Haben03;
                                s.Haben04 += saldo.Haben04;
                                s.Haben05 += saldo.Haben05;
                                s.Haben06 += saldo.Haben06;
                                s.Haben07 += saldo.Haben07;
                                s.Haben08 += saldo.Haben08;
                                s.Haben09 += saldo.Haben09;
                                s.Haben10 += saldo.Haben10;
                                s.Haben11 += saldo.Haben11;
                                s.Haben12 += saldo.Haben12;
                                s.Haben13 += saldo.Haben13;
                                s.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (p.ErrorResult(ex, iCounter).ToString() == DialogResult.OK.ToString())
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            lines.Clear();

            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Sachkontenstamm einlesen
        /// </summary>
        /// <param thirdPartyProvidersImport="path">sachkonten.txt</param>
        /// <returns>Mandantenstamm.ListeStammSachkonten</returns>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Sachkonto> lstSK = new List<Sachkonto>();
            List<string[]> lines = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int iCounter = 0;

            foreach (var elements in lines)
            {
                iCounter++;

                Sachkonto s = new Sachkonto();
                Unterkonto u = new Unterkonto();
                Saldo saldo = new Saldo();

                try
                {
                    #region Summenkonten
                    // Total and heading lines are dropped by looking at columns 1 to 3 before any
                    // field of the layout is read.
                    if (elements[1].Replace("\"", "").ToLower().Contains("summe")) { continue; }
                    if (elements.Length > 2)
                    {
                        if (elements[2].Replace("\"", "").ToLower().Contains("summe")) { continue; }
                        if (elements[2].Replace("\"", "").ToLower().Contains("ueberschrift")) { continue; }
                        if (elements[2].Replace("\"", "").ToLower().Contains("bis-summe")) { continue; }
                        if (elements[2].Replace("\"", "").ToLower().Contains("von-summe")) { continue; }

                    }
                    if (elements.Length > 3)
                    {
                        if (elements[3].Replace("\"", "").ToLower().Contains("überschrift")) { continue; }
                    }
                    #endregion

                    //Generische Felder
                    s.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    s.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //Konto
                    int Pos;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out Pos) || thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out Pos))
                    {
                        // The account number column is looked up as "Nr" or "Nr."; field names in
                        // this table keep their dots.
                        s.AltKonto = elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        double outValue;
                        if (double.TryParse(s.AltKonto, out outValue))
                        {
                            s.AltKonto = outValue.ToString();
                        }

                        //Ermittlung Kontonummer
                        s.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(s.AltKonto, faktoren.KrWechselAktiv);

                        double x;
                        if (!double.TryParse(s.KONTO, out x))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                s.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(s);
                                continue;
                            }

                            if (faktoren.KrWechselAktiv)
                                continue;
                        }
                        else
                        {
                            // An account that converts to 0 is left out.
                            if (s.KONTO == "0")
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    //KURZBEZ - Bezeichnung einiger Funktionen
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out Pos))
                    {
                        s.KURZBEZ = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        s.BEZEICHNUNG = elements[Convert.ToInt32(Pos)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // A dotted account number is split into main account and sub account. Example:
                    // "1020.01" gives main account 1020 and sub account 01; the main account then
                    // carries no name.
                    string[] KontenInhalt = s.KONTO.Split('.');

                    if (KontenInhalt.Length > 1)
                    {
                        s.KONTO = KontenInhalt[0];
                        u.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontenInhalt[1], s.BEZEICHNUNG, KontenInhalt[0]);

                        s.KURZBEZ = "";
                        s.BEZEICHNUNG = "";
                    }

                    //Hauptkonten, Unterkonten, Bilanz- und GUV-Form, Währungsart, Soll- und Habensaldo überarbeiten
                    double no_Exist;
                    if (double.TryParse(s.KONTO, out no_Exist))
                    {
                        s.Sachkonto_Nummern_Erweitern(s, faktoren);

                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            s.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(s);
                        }

                        continue;
                    }

                    //9007 raus
                    if (s.KONTO == "9007")
                    {
                        s.KONTENART = "0";
                        s.SATZART = "KA";
                    }


                    lstSK.Add(s);
                    if (u.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(u);
                    }

                    //Saldenliste
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out Pos))
                    {
                        saldo.AltKonto = s.AltKonto;

                        // Accounts on the skip list, which includes the collective accounts from
                        // the posting pass, get a master entry but no balance.
                        bool blnSkip = false;
                        double x;
                        if (double.TryParse(saldo.AltKonto, out x))
                        {
                            blnSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        }
                        else
                        {
                            blnSkip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (blnSkip)
                            continue;

                        saldo.KONTO = s.KONTO;
                        saldo.BEZEICHNUNG = s.KURZBEZ;

                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(elements[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * (-1);
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double abgleich = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = abgleich + saldo.EndSaldo;

                            Saldo s1 = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                            if (s1 != null)
                            {
                                s1.EbSoll += saldo.EbSoll;
                                s1.EbHaben += saldo.EbHaben;
                                s1.EbSaldo += saldo.EbSaldo;
                                s1.JvkzSoll += saldo.JvkzSoll;
                                s1.JvkZHaben += saldo.JvkZHaben;
                                s1.EndSaldo += saldo.EndSaldo;
                                s1.Soll01 += saldo.Soll01;
                                s1.Soll02 += saldo.Soll02;
                                s1.Soll03 += saldo.Soll03;
                                s1.Soll04 += saldo.Soll04;
                                s1.Soll05 += saldo.Soll05;
                                s1.Soll06 += saldo.Soll06;
                                s1.Soll07 += saldo.Soll07;
                                s1.Soll08 += saldo.Soll08;
                                s1.Soll09 += saldo.Soll09;
                                s1.Soll10 += saldo.Soll10;
                                s1.Soll11 += saldo.Soll11;
                                s1.Soll12 += saldo.Soll12;
                                s1.Soll13 += saldo.Soll13;
                                s1.Soll14 += saldo.Soll14;
                                s1.Haben01 += saldo.Haben01;
                                s1.Haben02 += saldo.Haben02;
                                s1.Haben03 += saldo.Haben03;
                                s1.Haben04 += saldo.Haben04;
                                s1.Haben05 += saldo.Haben05;
                                s1.Haben06 += saldo.Haben06;
                                s1.Haben07 += saldo.Haben07;
                                s1.Haben08 += saldo.Haben08;
                                s1.Haben09 += saldo.Haben09;
                                s1.Haben10 += saldo.Haben10;
                                s1.Haben11 += saldo.Haben11;
                                s1.Haben12 += saldo.Haben12;
                                s1.Haben13 += saldo.Haben13;
                                s1.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (s.ErrorResult(ex, iCounter).ToString() == DialogResult.OK.ToString())
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Duplicate converted accounts keep only the first master in file order.
            foreach (var group in lstSK.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First());
            }

            lstSK.Clear();

            lines.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList(); ;
            // Sub accounts are sorted by main and sub account number; a non-numeric one throws
            // because these sorts have no catch.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList(); ;
        }

        /// <summary>
        /// Buchungen der Sachkonten einlesen
        /// </summary>
        /// <param thirdPartyProvidersImport="path">FibuPosten.txt</param>
        /// <returns>Mandantenstamm.ListeBuchungen</returns>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> lstBuchungen = new List<Buchung>();

            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");
            int iCounter = 0;

            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();
                while (!string.IsNullOrEmpty(line))
                {
                    iCounter++;
                    Buchung b = new Buchung();
                    Unterkonto u = new Unterkonto();
                    string[] sa;
                    string strDK_PK = string.Empty;

                    StringReader stringReader;
                    try
                    {
                        stringReader = new StringReader(line);
                        using (var reader2 = new TextFieldParser(stringReader))
                        {
                            reader2.Delimiters = new string[] { ";" };
                            reader2.TextFieldType = FieldType.Delimited;
                            reader2.HasFieldsEnclosedInQuotes = true;

                            sa = reader2.ReadFields();
                        }

                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception)
                    {
                        stringReader = new StringReader(line);
                        using (var reader2 = new TextFieldParser(stringReader))
                        {
                            reader2.Delimiters = new string[] { ";" };
                            reader2.TextFieldType = FieldType.Delimited;
                            reader2.HasFieldsEnclosedInQuotes = false;

                            sa = reader2.ReadFields();
                        }

                        stringReader.Dispose();
                        stringReader = null;
                    }

                    try
                    {
                        b.MANDANT = faktoren.Mandant_Nummer_Neu;

                        //Gegenkontoart
                        int Pos;

                        // Postings whose counter account type is Anlage are not imported.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out Pos))
                        {
                            b.BU_FREIESFELD13 = sa[Pos].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (b.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        //Buchungsdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out Pos))
                        {
                            b.BUCHUNGSDATUMTAG = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            // The posting date is checked first; a date that cannot be parsed
                            // drops the line.
                            b.BuchungsDatumTag_Pruefung(b.BUCHUNGSDATUMTAG, faktoren);

                            DateTime BuchungsDatum;
                            if (DateTime.TryParse(b.BUCHUNGSDATUMTAG, out BuchungsDatum))
                            {
                                // The day gets no leading zero here but the month does. Example: 5
                                // March 2023 gives "5.03.2023". The receipt date below pads both.
                                string strTag = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string strMonat = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (strMonat.Length == 2)
                                    strMonat = "0" + strMonat;

                                string strJahr = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Year.ToString();
                                b.BUCHUNGSDATUMTAG = strTag + strMonat + strJahr;

                                b.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, b.BUCHUNGSDATUMTAG);

                                //Kalender Monat/Jahr aus dem Buchungsdatum ermitteln
                                b.KaldenderJahrMonat = DateTime.Parse(b.BUCHUNGSDATUMTAG).Month.ToString();
                                b.KaldenderJahrJahr = DateTime.Parse(b.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        //Herkunftskennzeichen aus der Vorverlegung
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out Pos))
                        {
                            b.Herkunftskz = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        //Herkunftsnummer aus der Vorverlegung
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out Pos))
                        {
                            // For debtor or creditor origin the person number is kept with its
                            // prefix, to book on the person in place of a skipped collective
                            // account.
                            if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                strDK_PK = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (b.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        strDK_PK = faktoren.Praefix_Debitor + strDK_PK;
                                    }
                                    else
                                    {
                                        strDK_PK = faktoren.Praefix_Kreditor + strDK_PK;
                                    }
                                }
                            }
                        }

                        //Transaktionsnummer 
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out Pos))
                        {
                            b.SortNumber = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        //Belegart
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out Pos))
                        {
                            b.BU_FREIESFELD12 = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        //PersonenKontonummer - Pruefung statt 4 Stellen Personenkonto ZAMIS 9007
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out Pos))
                        {
                            b.AltKonto = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(b.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            double outValue;
                            if (double.TryParse(b.AltKonto, out outValue))
                            {
                                b.AltKonto = outValue.ToString();
                            }

                            bool blnSkip = false;
                            double x;
                            if (double.TryParse(b.AltKonto, out x))
                            {
                                blnSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(b.AltKonto).ToString());
                            }
                            else
                            {
                                blnSkip = kontenrahmen_Alt.SkipKonto_Check(b.AltKonto);
                            }

                            // A posting on a skipped collective account is moved to the person
                            // from its origin; with no person number the line is dropped so the
                            // amount is not booked twice.
                            if (blnSkip)
                            {
                                if (!string.IsNullOrEmpty(strDK_PK))
                                {
                                    b.AltKonto = strDK_PK;
                                    b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, u).ToString();
                                    if (b.Abgelehnt)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                        line = reader.ReadLine();
                                        continue;
                                    }
                                }
                                else
                                {
                                    line = reader.ReadLine();
                                    continue;
                                }

                            }
                            else
                            {
                                b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, u).ToString();
                                if (b.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        //Belegdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out Pos))
                        {
                            b.BELEGDATUM = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            DateTime BelegDatum;
                            if (DateTime.TryParse(b.BELEGDATUM, out BelegDatum))
                            {
                                string strTag = Convert.ToDateTime(b.BELEGDATUM).Day.ToString() + ".";
                                if (strTag.Length == 2)
                                    strTag = "0" + strTag;

                                string strMonat = Convert.ToDateTime(b.BELEGDATUM).Month.ToString() + ".";
                                if (strMonat.Length == 2)
                                    strMonat = "0" + strMonat;

                                string strJahr = Convert.ToDateTime(b.BELEGDATUM).Year.ToString();
                                b.BELEGDATUM = strTag + strMonat + strJahr;

                                b.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(b.BELEGDATUM), faktoren);
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        //Belegnummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out Pos))
                        {
                            b.BELEGNR = sa[Pos].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        //ExterneBelegnummer optional
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out Pos))
                        {
                            b.BELEGNR2 = sa[Pos].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        // The external receipt number read above is always overwritten by the
                        // transaction number.
                        b.BELEGNR2 = b.SortNumber;

                        //Buchungstext
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out Pos))
                        {
                            b.BUCHUNGSTEXT = sa[Pos].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        //GEGENKONTO
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out Pos))
                        {
                            // A blank counter account, or the word DIVERSE, becomes 0.
                            b.AltGegenkonto = sa[Pos].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (string.IsNullOrEmpty(b.AltGegenkonto))
                            {
                                b.AltGegenkonto = "0";
                            }

                            // The counter account gets the person prefix by counter account type,
                            // the same rule as the masters.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (b.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    b.AltGegenkonto = faktoren.Praefix_Debitor + b.AltGegenkonto;
                                }
                                else if (b.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    b.AltGegenkonto = faktoren.Praefix_Kreditor + b.AltGegenkonto;
                                }
                            }

                            double outValue;
                            if (double.TryParse(b.AltGegenkonto, out outValue))
                            {
                                b.AltGegenkonto = outValue.ToString();
                            }

                            b.GEGENKONTO = b.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, u).ToString();

                            // If the counter account cannot be converted, the line is listed under
                            // its counter account and dropped.
                            if (b.Abgelehnt)
                            {
                                b.AltKonto = b.AltGegenkonto;
                                b.KONTO = b.GEGENKONTO;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        //Anpassung fehlende Vorlaufkonten zum 31.12.20...
                        if (b.GEGENKONTO.Equals("1"))
                        {
                            b.GEGENKONTO = "1500";
                        }

                        //Systembuchung
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out Pos))
                        {
                            b.BU_FREIESFELD11 = sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        //Beträge
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out Pos))
                        {
                            b.BetragSoll = Convert.ToDouble(sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out Pos))
                        {
                            b.BetragHaben = Convert.ToDouble(sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // A single amount column wins; otherwise the amount is debit minus credit
                        // rounded to two places. Example: 100.00 debit and 0 credit give 100.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out Pos))
                        {
                            b.BETRAG = Convert.ToDouble(sa[Pos].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }
                        else
                        {
                            b.BETRAG = Math.Round(b.BetragSoll - b.BetragHaben,2);
                        }

                        //Eröffnungsbuchung falls benötigt
                        if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else
                        {
                            b.BUCHUNGSSL = "4";
                        }

                        // Transaction number and posting date together form the key of one booking
                        // set. Example: "T100" on 5.03.2023 gives "T100_5.03.2023".
                        b.SortNumber = b.SortNumber + "_" + b.BUCHUNGSDATUMTAG;
                        lstBuchungen.Add(b);
                    }
                    catch (Exception ex)
                    {
                        if (b.ErrorResult(ex, iCounter).ToString() == DialogResult.OK.ToString())
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            // Cancel leaves the method before the postings read so far are handed
                            // on.
                            return;
                        }
                    }

                    line = reader.ReadLine();
                }
            }

            // The postings read so far are passed on to be stored as single BSL 4 postings.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(lstBuchungen, faktoren);
        }
    }
}
