/*
 * Reads a semicolon-separated CSV export whose column names are declared in an index.xml, and
 * turns it into the converter's import lists. CanConvert and SetControls decide whether the
 * provider applies, and the constant properties fix which import options it offers.
 * MandantenstammAusWirtschaftsjahr builds one client record from index.xml, sachkonto.csv and
 * personenkonto.csv. DatenEinlesen finds the tables, has DatenfelderErmitteln map field names to
 * column positions, and then calls the readers in a fixed order. Address, bank and Verdichtung
 * data go into instance dictionaries keyed by old account number, so they must be filled before
 * Personenkonten merges them. The cached FibuKontierung rows serve both Verdichtungskonten and
 * Buchungen.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using System.Data;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Instances keep state between calls: the GetBuchungen cache and the three lookup dictionaries
    /// are never reset in this class, so a second import run on the same instance reuses the rows
    /// and entries of the first one.
    /// </summary>
    class  Egecko: IThirdPartyProvider
    {

        /// <summary>
        /// Maps the account key built in Verdichtungskonten (prefixed for D and K rows) to column
        /// 19 of the same FibuKontierung row; Personenkonten reads it by prefixed AltKonto. Only the first
        /// value stored for a key is kept.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        /// <summary>
        /// Address data per normalized old account number, filled by PersonenAnschrift;
        /// Personenkonten copies only the PLZ, ORT, STRASSE, LAND and LandIsoCode fields from each
        /// entry, and the first row read for an account wins.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Anschrift = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Bank data per normalized old account number, filled by PersonenBankenstamm;
        /// Personenkonten copies only the five bank fields from each entry, and the first row read
        /// for an account wins.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Bankenstamm = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Parsed FibuKontierung rows, loaded on first use by GetBuchungen and then shared by
        /// Verdichtungskonten and Buchungen, so the file is split only once per instance.
        /// </summary>
        private List<string[]> listeBuchungen;

        /// <summary>
        /// Fixed processing mode name; Buchungen likewise books every line against the single
        /// counter account faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public String Aufbereitungsart
        {
            get { return "Verrechnungskonto";}
        }

        /// <summary>
        /// Automatische Ausgabe der Meldungen.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        /// <summary>
        /// Aktiviert die Buchungskreisverwaltung in der XI02.
        /// </summary>
        public Boolean Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Controlling and tax-key administration are always reported as off for this provider.
        /// </summary>
        public Boolean Controlling_Verwaltung
        {
	        get
	        {
		         return false;
	        }
        }

        public Boolean Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// The asset-accounting option is reported as both disabled and unchecked, whatever the
        /// input.
        /// </summary>
        public Boolean chk_Anlagenbuchhaltung_Enabled
        {
	        get
	        {  
                return false;
	        }
        }

        public Boolean chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// The chk_ getters from here on are constants: ledger accounts, debtors, creditors and
        /// bookings are enabled and checked, the client record is checked but not enabled, and
        /// open-item and balance lists are off.
        /// </summary>
        public Boolean chk_Buchungen_Enabled
        {
	        get
	        {  
                return true;
	        }
        }

        public Boolean chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_Debitoren_Checked
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_Finanzbuchhaltung_Enabled
        {
	        get
	        {  
                return true;
	        }
        }

        public Boolean chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_Kreditoren_Checked
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_Mandant_Enabled
        {
            get
            {
                return false;
            }
        }

        public Boolean chk_Mandant_Checked
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_OpListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public Boolean chk_OpListen_Checked
        {
            get
            {
                return false;
            }
        }

        public Boolean chk_Sachkonten_Enabled
        {
	        get
	        {  
                return true;
	        }
        }

        public Boolean chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        public Boolean chk_SaldenListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public Boolean chk_SaldenListen_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Document preparation stays off. Free fields are on, and Buchungen fills BU_FREIESFELD1
        /// and BU_FREIESFELD2 from the tax-key columns.
        /// </summary>
        public Boolean Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        public Boolean FreieFelder
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Aktiviert den Filter für Standard- / SKR-Konten (simuliert durch Sachkonto.KONTOFUNKTION).
        /// </summary>
        public Boolean skipKonten_Standard
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Prefix handling: prepending can be enabled but replacing cannot, and neither box is
        /// preset. The two Value getters return fixed numbers for the debtor and creditor prefix
        /// fields.
        /// </summary>
        public Boolean Praefix_Freischalten
        {
            get
            {
                return true;
            }
        }

        public Boolean Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return false;
            }
        }

        public Boolean Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;
            }
        }

        public Boolean Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;
            }
        }

        public Boolean Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return true;
            }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 1;
            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 7;
            }
        }

        /// <summary>
        /// object.ToString returns the namespace-qualified type name, and callers keep only the
        /// part after the last dot as the provider name.
        /// </summary>
        public String NameDerKlasse
        {
            get { return this.ToString(); }
        }

        /// <summary>
        /// Enkodierung der einzulesenden Daten.
        /// </summary>
        public Encoding encoding { get; set; }= Encoding.GetEncoding(1252);

        /// <summary>
        /// Den Data Provider prüfen.
        /// </summary>
        public Boolean CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            // The three flags are set by fibukontierung.csv, personenkonto.csv and sachkonto.csv.
            // Only file names are compared, after lower-casing, so folders and letter case in the
            // given paths do not matter.
            string strSachkonten = "fibukontierung.csv";
            string strPersonenkonten = "personenkonto.csv";
            string strTorderel_Debitoren = "sachkonto.csv";
            
            bool personenkonto = false;
            bool buchung = false;
            bool sachkonto = false;
            
            foreach (String strFremdanbieterInfos in FremdanbieterInfos){

                FileInfo fileFremdanbieterInfos = new FileInfo(strFremdanbieterInfos);

                    if (fileFremdanbieterInfos.Name.ToLower().Equals(strSachkonten))
                    {
                        buchung = true;
                    }

                    if (fileFremdanbieterInfos.Name.ToLower().Equals(strPersonenkonten))
                    {
                        personenkonto = true;
                    }

                    if (fileFremdanbieterInfos.Name.ToLower().Equals(strTorderel_Debitoren))
                    {
                        sachkonto = true;
                    }
            }

            // All three tables must be present; an empty list of paths returns false.
            if (buchung & personenkonto & sachkonto)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// These are the provider names this class answers for; SetControls compares against this
        /// list.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            List<String> l = new List<string>();
            l.Add("eGECKO");
            l.Add("pds");
            
            return l;
        }

        /// <summary>
        /// ProviderName must match one of the EmbeddedProvider names exactly and case-sensitively;
        /// null or unknown names give false.
        /// </summary>
        public Boolean SetControls(String ProviderName)
        {
            //Beinhaltet diese Klasse den FremdanbieterName?
            Boolean b_RueckGabe = false;
            List<String> l = EmbeddedProvider();
            foreach (String name in l)
            {
                if (name == ProviderName)
                {
                    b_RueckGabe = true;
                    break;
                }
            }
            return b_RueckGabe;
        }

        /// <summary>
        /// Only the first path passed here is ever read. Later calls return the cached rows, even
        /// when they pass a different path.
        /// </summary>
        private List<String[]> GetBuchungen(String path)
        {
            
            if (listeBuchungen == null)
            {
                listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            }
            return listeBuchungen;
        }

        private static string KontoOhneFuehrendeNullen(string konto)
        {
            long wert;
            return long.TryParse(konto, out wert) ? wert.ToString() : string.Empty;
        }

        /// <summary>
        /// Returns a list that holds exactly one client record on every exit path. Failure is
        /// signalled by an empty Mandantennummer and/or Result false, not by an exception.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, String ErkennungArt, Faktoren faktoren)
        {

            List<Mandantenstamm> MandantenstammListe = new List<Mandantenstamm>();

            Analyse analyse = new Analyse();
            
            List<string> listeEndungenKeller = new List<String>();
            
            FileInfo einzelnesVerzeichnis;
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            //Mit einem manuellen Pfad sind ggf. auch 3 und mehr Ebenen möglich ... das Modul soll hier nur den
            //Rumpfpfad erfassen
            if (ErkennungArt == "manuell")
            {
                // With manual detection the analysis sets mandantenstamm.Result. Any other
                // detection mode is treated as already checked.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }else{
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {

                // When the manual check failed and ErrorResult reports OK, the method stops with
                // an empty client number. Any other result skips to the dtb_mandant2.csv step at
                // the end.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = String.Empty;
                    MandantenstammListe.Add(mandantenstamm);
                    return MandantenstammListe;
                }
                
            }
            else
            {
                List<String> listeRumpfPfad = new List<String>();
                
                // If more than one sachkonto.csv lies below the path, Error_AnzahlJahre_Result is
                // called with the count. The method then returns the record with Result false and
                // an empty client number.
                listeRumpfPfad = Directory.EnumerateFiles(PathZeitraum, "sachkonto.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (listeRumpfPfad.Count > 1)
                {
                    string Anzahl = mandantenstamm.Error_AnzahlJahre_Result(listeRumpfPfad.Count, NameDerKlasse.Split('.').Last()).ToString();

                    listeRumpfPfad.Clear();
                    mandantenstamm.Mandantennummer = String.Empty;
                    mandantenstamm.Result = false;
                    MandantenstammListe.Add(mandantenstamm);
                    return MandantenstammListe;
                }

                try
                {
                    // Every index.xml below the path is parsed in turn, so values from a later
                    // file overwrite those from an earlier one.
                    foreach (String letzterOrdner in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories).ToList())
                    {

                        einzelnesVerzeichnis = new FileInfo(letzterOrdner);

                        string path = einzelnesVerzeichnis.Directory.Name;

                        //Make Mandantenstamm
                        List<string> StammDaten = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        doc.Load(einzelnesVerzeichnis.FullName);
                     
                        XmlNodeList nodeList = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int j = 0; j < nodeList.Count; j++)
                        {
                            // Removing every slash turns closing tags into opening ones, so the
                            // splitter below also uses them as separators.
                            StammDaten.Add(nodeList[j].InnerXml.Replace("/", ""));
                        }
                        for (int i = 0; i < StammDaten.Count; i++)
                        {
                            // Only the first DataSupplier entry supplies name and location.
                            if (MandantenstammListe.Count == 0)
                            { 
                                //“<DataSupplier><Name>Kanzlei Mustermann&amp;<Location>München<Comment>”     
                                //oder  “<DataSupplier><Name>Mustermann</Name><Location>München</Location></DataSupplier>”; 
                                string[] sSplitter = { "<Name>", "<Location>", "<Comment>" };
                                // Example: <Name>N</Name><Location>L</Location> becomes
                                // <Name>N<Name><Location>L<Location> without slashes and splits
                                // into "", "N", "", "L", "". The name is therefore at index 1 and
                                // the location at index 3. An entry with fewer parts throws, and
                                // the outer handler shows the message.
                                String[] StammDatenSplitted = StammDaten[i].Split(sSplitter, StringSplitOptions.None);

                                
                                // Reparatur für & im Mandantennamen
                                string Name1 = StammDatenSplitted[1].Replace("&amp;", "und");
                                string Ort = StammDatenSplitted[3];

                                mandantenstamm.Name1 = Name1;
                                mandantenstamm.Kurzbezeichnung = Name1;
                                mandantenstamm.Ort = Ort;
                                // PathOriginalFibu is the folder holding index.xml, and Provider
                                // is the short class name from NameDerKlasse.
                                mandantenstamm.PathOriginalFibu = einzelnesVerzeichnis.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                break;
                            }
                        }


                        Zeitraum zeitraumSummary = new Zeitraum();
                        List<Zeitraum> listeZeitraum = new List<Zeitraum>();
                        XmlDocument doc1 = new XmlDocument();
                        doc1.Load(einzelnesVerzeichnis.FullName);
                        
                        // The fiscal-year range comes only from the table whose URL is exactly
                        // FibuKontierung.csv. This comparison is case-sensitive, unlike the file
                        // searches in this method.
                        XmlNodeList nodeList1 = doc1.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            foreach (XmlNode node1 in nodeList1)
                            {
                                if (node1.SelectSingleNode("URL").InnerText=="FibuKontierung.csv")
                                {
                                    XmlNode node3 = node1.SelectSingleNode("Validity");
                                    try
                                    {
                                        // Only the first Validity child that has both From and To
                                        // is taken; children missing either are skipped. A missing
                                        // Validity element throws and moves on to the next table.
                                        foreach (XmlNode node4 in node3.ChildNodes)
                                        {
                                            zeitraumSummary = new Zeitraum();
                                            zeitraumSummary.Datei = "FibuKontierung.csv";
                                            try
                                            {
                                                zeitraumSummary.Anfang =node4.SelectSingleNode("From").InnerText;
                                                zeitraumSummary.Ende =node4.SelectSingleNode("To").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                continue;
                                            }
                                            listeZeitraum.Add(zeitraumSummary);
                                            break;
                                        
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        continue;
                                    }

                                    List<String> add = new List<String>();
                                    
                                    // listeZeitraum holds at most one range because of the break
                                    // above. If no range was found, the Substring calls below can
                                    // throw, and the handler around the table loop ignores the
                                    // error.
                                    foreach (Zeitraum z in listeZeitraum)
                                    {
                                        add.Add(z.Anfang + ";" + z.Ende);
                                        mandantenstamm.WjBeginn = z.Anfang;
                                        mandantenstamm.WjEnde = z.Ende;
                                        break;
                                    }

              
                                    // Dates are expected as dd.MM.yyyy: characters 0–1 give the
                                    // day, 3–4 the month and 6–9 the year. WjBeginn and WjEnde are
                                    // rebuilt from these parts, so any text after the year, such
                                    // as a time, is dropped.
                                    mandantenstamm.WjBeginnTag = mandantenstamm.WjBeginn.Substring(0, 2);
                                    mandantenstamm.WjBeginnMonat = mandantenstamm.WjBeginn.Substring(3, 2);
                                    mandantenstamm.WjBeginnJahr = mandantenstamm.WjBeginn.Substring(6, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                     mandantenstamm.WjEndeTag = mandantenstamm.WjEnde.Substring(0, 2);
                                    mandantenstamm.WjEndeMonat = mandantenstamm.WjEnde.Substring(3, 2);
                                    mandantenstamm.WjEndeJahr = mandantenstamm.WjEnde.Substring(6, 4);
                                    mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                }

                            }
                        }
                        catch (Exception)
                        {
                        }                       

                    }
                }

                catch (Exception excp)
                {

                    MessageBox.Show(excp.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);

                }

                // This pass derives the account-length parameters. Any exception here, such as a
                // row with too few columns, silently ends the pass, which also skips
                // Personen_Laengen and its Result check.
                try
                {

                    List<String> listCSVFibuKonfierung = new List<string>();
                    List<String> listFile = new List<string>();
                    List<string> listCSVPersonenkonto = new List<string>();
                    List<String> fileRumpfPfad = new List<string>();


                    List<int> laengeAll = new List<int>();
                    List<int> laengeDeb = new List<int>();
                    List<int> laengeKred = new List<int>();
                    listCSVFibuKonfierung = Directory.EnumerateFiles(PathZeitraum, "sachkonto.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (listCSVFibuKonfierung.Count > 0)
                    {

                        // After splitting on semicolons, column 5 (zero-based) holds the
                        // description searched and column 4 the account number taken from the same
                        // row.
                        int file = 5;
                        int fileBank = 4;

                        string FileBankKonto = String.Empty;
                        string Forderungen = String.Empty;
                        string GeldTransit = String.Empty;
                        string Kasse = String.Empty;
                        string Verbindlichk = String.Empty;
                        string Eroeffnungskonto = String.Empty;

                        string EDV = String.Empty;

                        listFile = File.ReadAllLines(listCSVFibuKonfierung[0], encoding).ToList();


                        // Each search stops at the first row whose description, without quotes and
                        // lower-cased, starts with the keyword. Leading zeros are dropped, so
                        // "01200" becomes "1200". A keyword with no match or a non-numeric
                        // account leaves its value empty.
                        for (int i = 0; i < listFile.Count; i++)
                        {
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("bank")))
                            {
                                FileBankKonto = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                FileBankKonto = KontoOhneFuehrendeNullen(FileBankKonto);
                                break;
                            }
                        }

                        for (int i = 0; i < listFile.Count; i++)
                        {
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus")))
                            {
                                Forderungen = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                Forderungen = KontoOhneFuehrendeNullen(Forderungen);
                                break;
                            }
                        }

                        for (int i = 0; i < listFile.Count; i++)
                        {
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit")))
                            {
                                GeldTransit = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                GeldTransit = KontoOhneFuehrendeNullen(GeldTransit);
                                break;
                            }
                        }

                        for (int i = 0; i < listFile.Count; i++)
                        {
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("kasse")))
                            {
                                Kasse = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                Kasse = KontoOhneFuehrendeNullen(Kasse);
                                break;
                            }
                        }

                        for (int i = 0; i < listFile.Count; i++)
                        {
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("edv")))
                            {
                                EDV = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                EDV = KontoOhneFuehrendeNullen(EDV);
                                break;
                            }
                        }

                        for (int i = 0; i < listFile.Count; i++)
                        {
                            // This keyword contains an umlaut, so it only matches when the file is
                            // read with the matching encoding (code page 1252 unless encoding was
                            // changed).
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten")))

                            {
                                Eroeffnungskonto = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                Eroeffnungskonto = KontoOhneFuehrendeNullen(Eroeffnungskonto);
                                break;
                            }
                        }


                        for (int i = 0; i < listFile.Count; i++)
                        {
                            if ((listFile[i].Split(';').ElementAt(file).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus")))
                            {
                                Verbindlichk = listFile[i].Split(';').ElementAt(fileBank).Replace("\"", string.Empty);
                                Verbindlichk = KontoOhneFuehrendeNullen(Verbindlichk);
                                break;
                            }
                        }
                       
                        // SkrParameter receives all seven accounts, with empty strings for
                        // keywords that were not found. Art_Laenge_Sachkonten is marked
                        // "ermittelt" only when a ledger account length was set.
                        mandantenstamm.SkrParameter(mandantenstamm, FileBankKonto, Forderungen, GeldTransit, Kasse, EDV, Eroeffnungskonto, Verbindlichk);
                        if ((mandantenstamm.LaengeSachkonten != String.Empty) & (mandantenstamm.LaengeSachkonten != null))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    // In personenkonto.csv, column 2 holds the type (d or k after lower-casing)
                    // and column 3 the account. Numbers go through double so leading zeros do not
                    // count, e.g. "0012345" has length 5. Other types are ignored, and laengeAll
                    // collects both kinds.
                    listCSVPersonenkonto=Directory.EnumerateFiles(PathZeitraum, "personenkonto.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (listCSVPersonenkonto.Count > 0)
                    {
                        // Only the first personenkonto.csv found is read, even if several exist
                        // below the path.
                        listFile = File.ReadAllLines(listCSVPersonenkonto.FirstOrDefault(), encoding).ToList();

                        foreach (String Zeile in listFile)
                        {
                            if (!string.IsNullOrEmpty(Zeile))
                            {
                               if (Zeile.Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "d")
                               {
                                   String Konto = Zeile.Split(';').ElementAt(3).Replace("\"", string.Empty);
                                   double dummy;
                                   if(double.TryParse(Konto, out dummy))
                                   {
                                       Konto = dummy.ToString();
                                   }
                                   laengeAll.Add(Konto.Length);
                                   laengeDeb.Add(Konto.Length);
                               }
                               else if (Zeile.Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "k")
                               {
                                   String Konto = Zeile.Split(';').ElementAt(3).Replace("\"", string.Empty);
                                   double dummy;
                                   if(double.TryParse(Konto, out dummy))
                                   {
                                       Konto = dummy.ToString();
                                   }
                                   laengeAll.Add(Konto.Length);
                                   laengeKred.Add(Konto.Length);
                               }
                            }
                        }
                    }
                    // Result is checked right after Personen_Laengen. When it is false, the record
                    // is returned at once with an empty client number.
                    mandantenstamm.Personen_Laengen(mandantenstamm, laengeDeb, laengeKred, laengeAll);

                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = String.Empty;
                        MandantenstammListe.Add(mandantenstamm);
                        return MandantenstammListe;
                    }

                    listCSVPersonenkonto.Clear();
                    listFile.Clear();
                    laengeDeb.Clear();
                    laengeKred.Clear();
                    laengeAll.Clear();
                    listCSVFibuKonfierung.Clear();
                    listFile.Clear();

                }

                catch (Exception)
                {
                }


            }
            
            // This search runs on every path that reaches it, including after a failed manual
            // check. When dtb_mandant2.csv exists anywhere below the path, all its locations are
            // passed to MandantenstammGespeichert.
            listeEndungenKeller = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (listeEndungenKeller.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listeEndungenKeller);
            }
            

            MandantenstammListe.Add(mandantenstamm);
            return MandantenstammListe;
            }

        /// <summary>
        /// Finds the paths of the known tables below faktoren.Path_Import, honouring the selected
        /// options. It then reads them in an order in which each step relies on the data the
        /// earlier ones left behind.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo File;
            string strSachkonten = String.Empty;
            string strPersonenkonten = String.Empty;
            string strAnschrift = String.Empty;
            string strBankenstamm = String.Empty;
            string strBuchung = String.Empty;
            string strVerdichtung = String.Empty;


            string strSaldovortraege = String.Empty;


            // If a table name occurs in several folders, the last one enumerated is used, because
            // each match overwrites the stored path.
            foreach (string f in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                File = new FileInfo(f);
                string strFileNameLower = File.Name.ToLower();

                if (strFileNameLower.Equals("sachkonto.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        strSachkonten = File.FullName;
                    }
                }
                else if (strFileNameLower.Equals("personenkonto.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        strPersonenkonten = File.FullName;
                    }
                }
                else if (strFileNameLower.Equals("anschriftgueltigkeit.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        strAnschrift = File.FullName;
                    }
                }
                else if (strFileNameLower.Equals("bankverbindung.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        strBankenstamm = File.FullName;
                    }
                }
                else if (strFileNameLower.Equals("fibukontierung.csv"))
                {
                    // FibuKontierung is always kept for Verdichtungskonten, even when bookings are
                    // not selected, because Personenkonten reads the Dict_Verdichtung it fills.
                    strVerdichtung = File.FullName;
                    if (faktoren.Chk_Buchungen)
                    {
                        strBuchung = File.FullName;
                    }
                }
                else if (strFileNameLower.Equals("kontoblattgeschaeftsjahr.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        strSaldovortraege = File.FullName;
                    }
                }
            }

            // Column positions must exist before any reader runs. Sachkonten, Personenkonten,
            // Buchungen and BuchungenSaldovortraege look up their columns in the dictionaries set
            // here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
      
            if (!String.IsNullOrEmpty(strSachkonten))
            {
                Sachkonten(strSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(strVerdichtung))
            {
                // Verdichtungskonten runs before Personenkonten so that Dict_Verdichtung is
                // filled. It runs before Buchungen so that kontenrahmen_Alt.dictSkipkonten is
                // rebuilt before the SkipKonto_Check calls.
                Verdichtungskonten(strVerdichtung, faktoren, kontenrahmen_Alt);
            }

            if (!String.IsNullOrEmpty(strAnschrift))
            {
                // Address and bank tables are read before Personenkonten, which merges their
                // entries by old account number; if the order were reversed, debtors and creditors
                // would get no address or bank data.
                PersonenAnschrift(strAnschrift, faktoren, kontenrahmen_Alt);
            }

            if (!String.IsNullOrEmpty(strBankenstamm))
            {
                PersonenBankenstamm(strBankenstamm, faktoren, kontenrahmen_Alt);
            }

            if (!String.IsNullOrEmpty(strPersonenkonten))
            {
                Personenkonten(strPersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(strBuchung))
            {
                Buchungen(strBuchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(strSaldovortraege))
            {
                BuchungenSaldovortraege(strSaldovortraege, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

        }

        /// <summary>
        /// Replaces the four column-index dictionaries and fills them from the index.xml next to
        /// the first fibukontierung.csv found. For each known table, every VariableLength child
        /// with a Name adds that name, mapped to its position among the counted children.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<String, Int32>();
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<String, Int32>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<String, Int32>();
            thirdPartyProvidersImport.Dict_Saldovortraege = new Dictionary<String, Int32>();

            string filenameWithoutPath = "index.xml";
            List<string> CSVFibuKonfierung = new List<string>();


            // Without any fibukontierung.csv the dictionaries stay empty and no message is shown.
            CSVFibuKonfierung = Directory.EnumerateFiles(faktoren.Path_Import, "fibukontierung.csv".ToLower(), SearchOption.AllDirectories).ToList();
            if (CSVFibuKonfierung.Count > 0)
            {
                // Wrapping the file path in DirectoryInfo and taking Parent gives the folder that
                // holds the CSV, where index.xml is expected.
                DirectoryInfo directoryInfo = new DirectoryInfo(CSVFibuKonfierung.First());
                directoryInfo = directoryInfo.Parent;
                if (File.Exists(Path.Combine(directoryInfo.FullName, filenameWithoutPath)))
                {



                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(directoryInfo.FullName, filenameWithoutPath));

                        XmlNodeList nodeList1 = doc.DocumentElement.SelectNodes("//Media//Table");


                        XmlNode node3;
                        foreach (XmlNode node1 in nodeList1)
                        {
                            // Tables are matched by a lower-cased substring of their URL.
                            // personenkonto.csv does not contain sachkonto.csv, so the two tables
                            // never match each other's block.
                            if ((node1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonto.csv"))
                            {
                                node3 = node1.SelectSingleNode("VariableLength");
                                try
                                {
                                    int cnt_Kontofunktion = 0;
                                    // A child without a Name element hits continue before the
                                    // counter advances, so it takes no position. A duplicate name
                                    // keeps its first position while the counter still moves on,
                                    // so later columns stay aligned.
                                    foreach (XmlNode node4 in node3.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node4.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(Datenfeld.Feld, cnt_Kontofunktion);
                                        }
                                        cnt_Kontofunktion++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((node1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonto.csv"))
                            {
                                node3 = node1.SelectSingleNode("VariableLength");
                                try
                                {
                                    int cnt_Kontofunktion = 0;
                                    foreach (XmlNode node4 in node3.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node4.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Personenkonten.Add(Datenfeld.Feld, cnt_Kontofunktion);
                                        }
                                        cnt_Kontofunktion++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((node1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibukontierung.csv"))
                            {
                                node3 = node1.SelectSingleNode("VariableLength");
                                try
                                {
                                    int cnt_Kontofunktion = 0;
                                    foreach (XmlNode node4 in node3.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            // Hyphens are removed for the booking table only, so
                                            // Buchungen looks up names without them.
                                            // BuchungenSaldovortraege keeps them, as in
                                            // Geschäftsjahr.Beginn-Datum.
                                            Datenfeld.Feld = node4.SelectSingleNode("Name").InnerText.Replace("-",string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(Datenfeld.Feld, cnt_Kontofunktion);
                                        }
                                        cnt_Kontofunktion++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((node1.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontoblattgeschaeftsjahr.csv"))
                            {
                                node3 = node1.SelectSingleNode("VariableLength");
                                try
                                {
                                    int cnt_Kontofunktion = 0;
                                    foreach (XmlNode node4 in node3.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node4.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldovortraege.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldovortraege.Add(Datenfeld.Feld, cnt_Kontofunktion);
                                        }
                                        cnt_Kontofunktion++;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                             
                        }
                    
                    }
                    catch (Exception Ex)
                    {
                        // A missing or unreadable index.xml is only reported; DatenEinlesen still
                        // goes on with whatever dictionaries were filled.
                        MessageBox.Show(Ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }       
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // The warning appears when no ledger, personal-account or balance columns were
                // found. Dict_Buchungen is not part of this check, so bookings can still be read.
                if ((thirdPartyProvidersImport.Dict_Sachkonten.Count == 0) & (thirdPartyProvidersImport.Dict_Personenkonten.Count == 0) & (thirdPartyProvidersImport.Dict_Saldovortraege.Count == 0))
                {
                    MessageBox.Show("Diese GDPdU Ausgabe ist veraltet und entspricht nicht den erwarteten Vorgaben." + System.Environment.NewLine + System.Environment.NewLine + "Es werden nur Buchungssätze ohne Stammdaten und ohne Saldovorträge konvertiert.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                CSVFibuKonfierung.Clear();
            }
        }

        /// <summary>
        /// Turns each sachkonto.csv row into a Sachkonto, plus an Unterkonto when the converted
        /// number contains a dot. It appends both to the import lists and then sorts both lists
        /// numerically.
        /// </summary>
        private void Sachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> DatenZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zähler = 0;
            foreach (String[] Felder in DatenZeilen)
            {
                
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int int_Index;
                    // Rows are processed only when index.xml names a Sachkonto.Kontonummer column;
                    // otherwise every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Sachkonto.Kontonummer", out int_Index))
                    {
                        sachkonto.AltKonto = Felder[int_Index].Replace("\"", string.Empty);


                        double d;
                        // Parsing through double strips leading zeros before the conversion, so
                        // "0480" is passed on as "480".
                        if (Double.TryParse(sachkonto.AltKonto, out d))
                        {
                            sachkonto.AltKonto = d.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto,faktoren.KrWechselAktiv);
      
                        // A converted number that is not numeric rejects the row. Without an
                        // active chart change it is listed in Liste_Hinweis_Konten_Sachkonten;
                        // with one it is dropped silently.
                        if (!Double.TryParse(sachkonto.KONTO, out d))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // Whenever the index declares Sachkonto.Bezeichnung, the description is read
                    // from column 5, and KURZBEZ and BEZEICHNUNG get the same text.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Sachkonto.Bezeichnung", out int_Index))
                    {
                        sachkonto.KURZBEZ = Felder[5].Replace("\"", string.Empty);
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                    }

                    // A dotted number such as 1200.5 becomes main account 1200 and sub account 5.
                    // The description goes to the Unterkonto and is cleared on the main account.
                    string[] SachkontoSplitter = sachkonto.KONTO.Split('.');

                    if (SachkontoSplitter.Length > 1)
                    { 
                        sachkonto.KONTO = SachkontoSplitter[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, SachkontoSplitter[1], sachkonto.BEZEICHNUNG, SachkontoSplitter[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }


                    sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);  


                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    // Only Unterkonto objects marked "UK" are added to ListeStammUnterkonten.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }

                }
                catch (Exception Ex)
                {
                    // ErrorResult decides for each failing row: OK skips the row, and any other
                    // answer ends the method before the sorting below.
                    if (sachkonto.ErrorResult(Ex, zähler).ToString() == "OK")
                    {

                        continue;

                    }
                    else
                    {
                        return;
                    }
                }
            }

            DatenZeilen.Clear();
            // The sort uses Convert.ToInt64, so every KONTO kept must be numeric by now.
            var query = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = query.ToList();
            List<Sachkonto> distinctList = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();


            var queryUnterkonto = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
            thirdPartyProvidersImport.ListeStammUnterkonten = queryUnterkonto.ToList();


        }

        /// <summary>
        /// Reads anschriftgueltigkeit.csv by fixed column positions into Dict_Anschrift. Any row
        /// that fails is skipped without a message.
        /// </summary>
        private void PersonenAnschrift(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {

            List<String[]> DatenZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);


            foreach (String[] Felder in DatenZeilen)
            {
                Personenkonto personenkonto = new Personenkonto();

                try
                {

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The account is in column 3. It is normalized through double, so the key
                    // equals the AltKonto that Personenkonten computes for the same account.
                    personenkonto.AltKonto = Felder[3].Replace("\"", "");

                    double d;
                    if (Double.TryParse(personenkonto.AltKonto, out d))
                    {
                        personenkonto.AltKonto = d.ToString();
                    }

                    // KONTO and the multiplier are worked out here as well, but Personenkonten
                    // copies only the address fields from this object.
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);


                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    personenkonto.TypKonto = Felder[2].Replace("\"", "");
                    personenkonto.BEZEICHNUNG = Felder[4].Replace("\"", "");
                    personenkonto.KURZBEZ = Felder[8].Replace("\"", "");
                    personenkonto.PLZ = Felder[13].Replace("\"", "");
                    personenkonto.ORT = Felder[14].Replace("\"", "");
                    // The street is column 15, a space, then columns 16 and 17 with ",00" removed,
                    // so a house-number field "12,00" becomes "12".
                    personenkonto.STRASSE = Felder[15].Replace("\"", "") + " " + Felder[16].Replace("\"", "").Replace(",00", "") + Felder[17].Replace("\"", "").Replace(",00", "");
                    // Country and ISO code are read only when the row has at least 29 columns, so
                    // that index 28 exists.
                    if (Felder.Length > 28)
                    {
                        personenkonto.LAND = Felder[26].Replace("\"", "");
                        personenkonto.LandIsoCode = Felder[28].Replace("\"", "");
                    }
                    if (!(Dict_Anschrift.ContainsKey(personenkonto.AltKonto)))
                    {
                        Dict_Anschrift.Add(personenkonto.AltKonto, personenkonto);
                    }

                }
                catch (Exception)
                {
                }
            }

            DatenZeilen.Clear();
        }

        /// <summary>
        /// Reads bankverbindung.csv by fixed positions into Dict_Bankenstamm: account in column 2,
        /// then IBAN, bank account, bank code, SWIFT and bank name from columns 5, 6, 8, 10 and 11.
        /// Failing rows go through ErrorResult, which can end the whole read.
        /// </summary>
        private void PersonenBankenstamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {

            List<String[]> DatenZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zähler = 0;

            foreach (String[] Felder in DatenZeilen)
            {
                Personenkonto personenkonto = new Personenkonto();

                try
                {

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.AltKonto = Felder[2].Replace("\"", "");

                    double d;
                    if (Double.TryParse(personenkonto.AltKonto, out d))
                    {

                        personenkonto.AltKonto = d.ToString();

                    }

                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {

                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    personenkonto.IBAN1 = Felder[5].Replace("\"", "");
                    personenkonto.BANKKONTO1 = Felder[6].Replace("\"", "");
                    personenkonto.BLZ1 = Felder[8].Replace("\"", "");
                    personenkonto.SWIFT1 = Felder[10].Replace("\"", "");
                    personenkonto.BANKNAME1 = Felder[11].Replace("\"", "");

                    if (!(Dict_Bankenstamm.ContainsKey(personenkonto.AltKonto)))
                    {
                        Dict_Bankenstamm.Add(personenkonto.AltKonto, personenkonto);
                    }

                }
                catch (Exception Ex)
                {
                    if (personenkonto.ErrorResult(Ex, zähler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            DatenZeilen.Clear();
        }

        /// <summary>
        /// Builds debtors and creditors from personenkonto.csv, fills them from the address, bank
        /// and Verdichtung dictionaries, and finally sorts both lists by their prefixed number.
        /// </summary>
        private void Personenkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<String[]> DatenZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zähler = 0;
            foreach (String[] Felder in DatenZeilen)
            {
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int int_Index;
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Kontonummer", out int_Index))
                    {
                        personenkonto.AltKonto = Felder[int_Index].Replace("\"", string.Empty);

                        double d;
                        if (Double.TryParse(personenkonto.AltKonto, out d))
                        {
                            personenkonto.AltKonto = d.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        
                        // A non-numeric converted number is handled as in Sachkonten: listed in
                        // Liste_Hinweis_Konten_Personenkonten without a chart change, and dropped
                        // silently with one.
                        if (!Double.TryParse(personenkonto.KONTO, out d))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }


                        }
                        // Multiplying widens the number, e.g. 12345 × 10 gives 123450. The result
                        // must then lie between Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Kreditoren.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren) || (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren))
                        {

                            // Accounts outside that range trigger
                            // Error_Multiplizieren_Vor_Deb_Kred. OK lists the account in
                            // Liste_Hinweis_Konten_Personenkonten and skips it; any other answer
                            // stops the read and leaves both lists unsorted.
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
                    else
                    {
                        continue;
                    }

                    // Type, names, VAT ID and tax number are filled only for columns the index
                    // declares; others stay at their defaults.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Kontenart", out int_Index))
                    {
                        personenkonto.TypKonto = Felder[int_Index].Replace("\"", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Bezeichnung", out int_Index))
                    {
                        personenkonto.BEZEICHNUNG = Felder[int_Index].Replace("\"", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Geschäftspartner.Anzeigename", out int_Index))
                    {
                        personenkonto.KURZBEZ = Felder[int_Index].Replace("\"", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Umsatzsteuer_Ident_Nummer", out int_Index))
                    {
                        personenkonto.USTID = Felder[int_Index].Replace("\"", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Steuernummer", out int_Index))
                    {
                        personenkonto.STEUERNUMMER = Felder[int_Index].Replace("\"", string.Empty);
                    }

                    // Address and bank data are matched by the normalized AltKonto, which is also
                    // how PersonenAnschrift and PersonenBankenstamm key their dictionaries.
                    if (Dict_Anschrift.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.PLZ = Dict_Anschrift[personenkonto.AltKonto].PLZ;
                        personenkonto.ORT = Dict_Anschrift[personenkonto.AltKonto].ORT;
                        personenkonto.STRASSE = Dict_Anschrift[personenkonto.AltKonto].STRASSE;
                        personenkonto.LAND = Dict_Anschrift[personenkonto.AltKonto].LAND;
                        personenkonto.LandIsoCode = Dict_Anschrift[personenkonto.AltKonto].LandIsoCode;
                    }

                    if (Dict_Bankenstamm.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.IBAN1 = Dict_Bankenstamm[personenkonto.AltKonto].IBAN1;
                        personenkonto.BANKKONTO1 = Dict_Bankenstamm[personenkonto.AltKonto].BANKKONTO1;
                        personenkonto.BLZ1 = Dict_Bankenstamm[personenkonto.AltKonto].BLZ1;
                        personenkonto.SWIFT1 = Dict_Bankenstamm[personenkonto.AltKonto].SWIFT1;
                        personenkonto.BANKNAME1 = Dict_Bankenstamm[personenkonto.AltKonto].BANKNAME1;
                    }
                   

                    // Only an exact "D" makes a debtor. Every other type value, including "K" or
                    // an empty one, goes to the creditor list.
                    if (personenkonto.TypKonto =="D")
                    {
                        string BezKonto = String.Empty;

                        // The Verdichtung account is looked up by the prefixed AltKonto. When there is no
                        // entry, an empty string still goes through Konverter_Konto_Sachkonten,
                        // and VerdichtungskontoErweitern runs only for a non-empty result.
                        if (Dict_Verdichtung.ContainsKey(faktoren.Praefix_Debitor + personenkonto.AltKonto))
                        {
                            BezKonto = Dict_Verdichtung[faktoren.Praefix_Debitor + personenkonto.AltKonto];
                        }

                        personenkonto.VERDICHTKONTO = BezKonto;
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO,faktoren.KrWechselAktiv);

                        if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }   
                       
                        // The prefix is joined on as text, e.g. prefix 1 and account 10000 give
                        // 110000, so the sort below orders the prefixed numbers.
                        personenkonto.KONTO = faktoren.Praefix_Debitor + personenkonto.KONTO;

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                    }
                    else
                    {
                        string BezKonto = String.Empty;

                        if (Dict_Verdichtung.ContainsKey(faktoren.Praefix_Kreditor + personenkonto.AltKonto))
                        {
                            BezKonto = Dict_Verdichtung[faktoren.Praefix_Kreditor + personenkonto.AltKonto];
                        }

                        personenkonto.VERDICHTKONTO = BezKonto;
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO,faktoren.KrWechselAktiv);

                        if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        } 

                        personenkonto.KONTO = faktoren.Praefix_Kreditor + personenkonto.KONTO;

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);


                    }

                }
                catch (Exception Ex)
                {
                    if (personenkonto.ErrorResult(Ex, zähler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }

                }
            }
            try
            {
                // Sorting uses Convert.ToInt64 on the prefixed numbers. A failure is only shown in
                // a message box, and the lists then stay in read order.
                var query_Deb = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
                thirdPartyProvidersImport.ListeStammDebitoren = query_Deb.ToList();

                var query_Kred = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
                thirdPartyProvidersImport.ListeStammKreditoren = query_Kred.ToList();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message, "Hinweis Sortieren Personenkonten");
            }


        }

        /// <summary>
        /// Walks the cached FibuKontierung rows. For each account it records column 19 in
        /// Dict_Verdichtung and adds that value to kontenrahmen_Alt.dictSkipkonten, then adds four
        /// fixed accounts scaled to the old ledger length.
        /// </summary>
        private void Verdichtungskonten(String path, Faktoren faktoren,Kontenrahmen kontenrahmen_Alt)
        {
            // dictSkipkonten is rebuilt from scratch here, so entries from an earlier call do not
            // survive.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            List<String[]> DatenZeilen = GetBuchungen(path);

            int zähler = 0;
            foreach (String[] Felder in DatenZeilen)
            {
                zähler++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // Column 23 is the counter account and column 22 its type. Rows with an empty
                    // counter account are ignored.
                    string strGegenkonto = Felder[23].Replace("\"", string.Empty);

                    if (strGegenkonto == string.Empty)
                    {
                        continue;
                    }

                    string KontoArt = Felder[22].Replace("\"", string.Empty);





                    //Konto ermitteln

                    if (strGegenkonto != string.Empty)
                    {
                        buchung.AltKonto = strGegenkonto;
                        buchung.KONTO = buchung.AltKonto;
                    }

                    // D and K counter accounts are keyed with the debtor or creditor prefix; any
                    // other type keeps the plain number.
                    if (KontoArt == "D")
                    {
                        buchung.KONTO = faktoren.Praefix_Debitor+buchung.AltKonto;
                    }

                    if (KontoArt == "K")
                    {
                        buchung.KONTO = faktoren.Praefix_Kreditor+buchung.AltKonto;
                    }

                    string VerdichtungsKonto = Felder[19].Replace("\"", string.Empty);

                    // Only the first value seen for an account key is stored, and every column-19
                    // value goes into the skip dictionary once.
                    if (!Dict_Verdichtung.ContainsKey(buchung.KONTO))
                            {
                                Dict_Verdichtung.Add(buchung.KONTO, VerdichtungsKonto);
                            }
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(VerdichtungsKonto))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(VerdichtungsKonto, 0);

                    }
                }
                catch (Exception Ex)
                {
                    if (buchung.ErrorResult(Ex, zähler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // The factor scales the four fixed numbers to the old ledger length: each digit above
            // four multiplies by 10. For length 6 the factor is 100, so 9000 becomes 900000.
            // Lengths outside 4 to 10 keep factor 1.
            int GegenkontenKorrektur = 1;
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
            {
                GegenkontenKorrektur = 1;

            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
            {
                GegenkontenKorrektur = 10;

            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
            {
                GegenkontenKorrektur = 100;

            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
            {
                GegenkontenKorrektur = 1000;

            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
            {
                GegenkontenKorrektur = 10000;

            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
            {
                GegenkontenKorrektur = 100000;

            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
            {
                GegenkontenKorrektur = 1000000;

            }
            //Gegenkontenkorrektur - ist keine Gegenkontenkorrektur ... versehentlich ist hier in Version 11101 eine falsche Zuweisung vorhanden.
            if (!(kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9000*GegenkontenKorrektur))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9000*GegenkontenKorrektur), 0);
            }
             if (!(kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9007*GegenkontenKorrektur))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9007*GegenkontenKorrektur), 0);
            }
            if (!(kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9008*GegenkontenKorrektur))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9008*GegenkontenKorrektur), 0);
            }
            if (!(kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9009*GegenkontenKorrektur))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9009*GegenkontenKorrektur), 0);
            }

        }

        /// <summary>
        /// Turns each cached FibuKontierung row into a one-sided Buchung against the clearing
        /// account, with sign, dates, foreign-currency rate and free fields, and appends it to
        /// ListeBuchung.
        /// </summary>
        private void Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
           

            List<String[]> DatenZeilen = GetBuchungen(path);

            int zähler = 0;
            foreach (String[] Felder in DatenZeilen)
            {
                zähler++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int int_Index;
                    String strKontoArt = String.Empty;
                    String strPersonenkonto = String.Empty;

                    // Rows are processed only when the index names a Sachkonto.Kontonummer column
                    // for the booking table; otherwise each row is skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sachkonto.Kontonummer", out int_Index))
                    {
                        buchung.AltKonto = Felder[int_Index].Replace("\"", string.Empty);

                        double d;
                        if (Double.TryParse(buchung.AltKonto, out d))
                        {

                            buchung.AltKonto = d.ToString();
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Personenkonto.Kontonummer", out int_Index))
                        {
                            strPersonenkonto = Felder[int_Index].Replace("\"", string.Empty);

                            if (Double.TryParse(strPersonenkonto, out d))
                            {

                                strPersonenkonto = d.ToString();
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Personenkonto.Kontenart", out int_Index))
                        {
                            strKontoArt = Felder[int_Index].Replace("\"", string.Empty);
                        }

           

                        

                        //Konto ermitteln

                        if (strPersonenkonto != String.Empty)
                        {
                            // A non-empty personal account replaces the ledger account, so the
                            // booking lands on the debtor or creditor.
                            buchung.AltKonto = strPersonenkonto;
                        }

                        bool Skip = false;

                        // Numeric accounts are checked in their Int64 form, so leading zeros do
                        // not change the result of SkipKonto_Check.
                        if (Double.TryParse(buchung.AltKonto, out d))
                        {
                            Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            Skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (Skip)
                        {
                            continue;
                        }

 
                        // Ermitteln_Konto computes the new account and can mark the booking as
                        // rejected through Abgelehnt.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        
                        // A personal account that comes back unchanged and lies below the start of
                        // the debtor range is rejected into Liste_Hinweis_Konten_Buchungen. A
                        // non-numeric KONTO throws here and goes to ErrorResult.
                        if ((strPersonenkonto == buchung.KONTO && Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Debitoren))
                        {
                            buchung.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        // An account that converts to zero is skipped without a message.
                        if (Convert.ToInt64(buchung.KONTO) == 0)
                        {
                            continue;
                        }

                        // D and K get their prefix and type; any other or missing type makes a
                        // ledger booking of type S.
                        if (strKontoArt == "D")
                        {
                            buchung.KONTO = faktoren.Praefix_Debitor+buchung.KONTO;
                            buchung.TypKonto = "D";
                        }
                        else if (strKontoArt == "K")
                        {
                            buchung.KONTO = faktoren.Praefix_Kreditor+buchung.KONTO;
                            buchung.TypKonto = "K";
                        }
                        else
                        {
                            buchung.TypKonto = "S";
                        }
                    }
                    else
                    {
                        continue;
                    }
                    buchung.AltGegenkonto = String.Empty;
                   
                        // Every booking gets the same counter account and BUCHUNGSSL 4, and the
                        // old counter account is left empty.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                  

                    buchung.BUCHUNGSSL = "4";
                   


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuBeleg.Belegdatum", out int_Index))
                    {
                        buchung.BELEGDATUM = Felder[int_Index].Replace("\"", string.Empty);
                        // Convert.ToDateTime parses with the current culture, and a date it cannot
                        // read throws into ErrorResult for this row.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

 
                   
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode.von", out int_Index))
                    {
                        // Periode.von supplies the booking date, from which the calendar year and
                        // month and WjMonat are taken.
                        buchung.BUCHUNGSDATUMTAG = Felder[int_Index].Replace("\"", string.Empty);

                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;
                    }
                 
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuBeleg.Belegnummer", out int_Index))
                    {
                        buchung.BELEGNR = Felder[int_Index].Replace("\"", string.Empty);
                    }
                
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.Buchungstext", out int_Index))
                    {
                        buchung.BUCHUNGSTEXT = Felder[int_Index].Replace("\"", string.Empty).Replace(";", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.Betrag_Hauswährung", out int_Index))
                    {
                        buchung.BETRAG = Convert.ToDouble(Felder[int_Index].Replace("\"", string.Empty));

                        // Bookings with a zero home-currency amount are skipped.
                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.S/H", out int_Index))
                    {
                        buchung.BetragVorzeichen = Felder[int_Index].Replace("\"", string.Empty);


                        // "H" negates the amount and stores it in BetragHaben; any other marker
                        // counts as debit and fills BetragSoll.
                        if (buchung.BetragVorzeichen == "H")
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragHaben = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BetragSoll = buchung.BETRAG;
                        }
                    }

                    


                    //Felder werden verschoben...
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Währung.Währung", out int_Index))
                    {
                         // Removing EUR leaves an empty ID for home-currency rows, so only other
                         // currencies read the document-currency amount.
                         buchung.WAEHRUNGSID = Felder[int_Index].Replace("\"", string.Empty).Replace("EUR", string.Empty);


                         if (buchung.WAEHRUNGSID != string.Empty)
                         {
                             if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.Betrag_Belegwährung", out int_Index))
                             {
                                 buchung.BetragFW = Convert.ToDouble(Felder[int_Index].Replace("\"", string.Empty));
                                 if (buchung.BetragVorzeichen == "H")
                                 {
                                     buchung.BetragFWHaben = buchung.BetragFW * (-1);
                                     buchung.BetragFW = buchung.BetragFWHaben;
                                 }
                                 else
                                 {
                                     buchung.BetragFWSoll = buchung.BetragFW;
                                     
                                 }
                               
    

                                 // The rate is |FW ÷ HW| rounded to eight places, e.g. 110 ÷ 100
                                 // gives 1.1. Both amounts were negated together for "H", so the
                                 // sign does not affect it. A zero foreign amount clears rate and
                                 // currency; otherwise BETRAG becomes the foreign amount.
                                 buchung.WKURS = Convert.ToString(Math.Abs(Math.Round(buchung.BetragFW / buchung.BETRAG, 8)));

                                 if (buchung.BetragFW == 0)
                                 {
                                     buchung.WKURS = string.Empty;
                                     buchung.WAEHRUNGSID = string.Empty;
                                 }
                                 else
                                 {
                                     buchung.BETRAG = buchung.BetragFW;
                                 }
                             }
                         }
                    }





                    //FreieFelder
                     if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SteuerschlüsselGültigkeit.Prozentsatz", out int_Index))
                     {
                         // The tax percentage goes to free field 1 and the tax key to free field
                         // 2, each only when the index declares the matching column.
                         buchung.BU_FREIESFELD1 = Felder[int_Index].Replace("\"", string.Empty);
                     }
                     if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerschlüssel.Schlüssel", out int_Index))
                     {
                         buchung.BU_FREIESFELD2 = Felder[int_Index].Replace("\"", string.Empty);
                     }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception Ex)
                {
                    // ErrorResult decides for each failing row: OK skips it, and any other answer
                    // ends the read, keeping the bookings already added.
                    if (buchung.ErrorResult(Ex, zähler).ToString() == "OK")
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

        /// <summary>
        /// Creates one opening-balance booking per account row of kontoblattgeschaeftsjahr.csv.
        /// Nothing happens unless index.xml declared columns for that table.
        /// </summary>
        private void BuchungenSaldovortraege(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            if (thirdPartyProvidersImport.Dict_Saldovortraege.Count > 0)
            {
                List<String[]> DatenZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

                int zähler = 0;
                foreach (String[] Felder in DatenZeilen)
                {


                    Buchung buchungSaldovortrag = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    try
                    {
                        

                        buchungSaldovortrag.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int int_Index;
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Sachkonto.Kontonummer", out int_Index))
                        {
                            //Möglicherweise ist die Kontonummer in der 2 Spalte hinter CSV
                            if (String.IsNullOrEmpty(Felder[int_Index].Replace("\"", string.Empty)))
                            {
                                // Only this fallback value is normalized through double. The long
                                // check below then rejects anything that is not a whole number.
                                buchungSaldovortrag.AltKonto = Felder[int_Index+1].Replace("\"", string.Empty);

                                double dAltKonto;
                                if (Double.TryParse(buchungSaldovortrag.AltKonto, out dAltKonto))
                                {

                                    buchungSaldovortrag.AltKonto = dAltKonto.ToString();
                                }
                            }
                            else
                            {
                                buchungSaldovortrag.AltKonto = Felder[int_Index].Replace("\"", string.Empty);
                            }

                            long lAltKonto = 0;

                            if (!long.TryParse(buchungSaldovortrag.AltKonto,out lAltKonto))
                            {
                                continue;
                            }

                            // Convert.ToInt64 drops leading zeros, so "00420" becomes "420" before
                            // the skip check and the conversion.
                            buchungSaldovortrag.AltKonto = Convert.ToInt64(buchungSaldovortrag.AltKonto).ToString();
                            
                            //Konto ermitteln

                            bool Skip = false;

                            double d;
                            if (Double.TryParse(buchungSaldovortrag.AltKonto, out d))
                            {
                                Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungSaldovortrag.AltKonto).ToString());
                            }
                            else
                            {
                                Skip = kontenrahmen_Alt.SkipKonto_Check(buchungSaldovortrag.AltKonto);
                            }

                            if (Skip)
                            {
                                continue;
                            }

                            buchungSaldovortrag.KONTO = buchungSaldovortrag.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // Bookings rejected by Ermitteln_Konto are listed in
                            // Liste_Hinweis_Konten_Buchungen, and an empty or zero result is skipped.
                            if (buchungSaldovortrag.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungSaldovortrag);
                                continue;
                            }

                            if (String.IsNullOrEmpty(buchungSaldovortrag.KONTO) || buchungSaldovortrag.KONTO == "0")
                            {
                                continue;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Geschäftsjahr.Beginn-Datum", out int_Index))
                        {
                            // The fiscal-year start date serves as both document date and booking
                            // date, so every opening balance falls in the first month.
                            buchungSaldovortrag.BELEGDATUM = Felder[int_Index].Replace("\"", string.Empty);
                            buchungSaldovortrag.BUCHUNGSDATUMTAG = Felder[int_Index].Replace("\"", string.Empty);

                            buchungSaldovortrag.KaldenderJahrJahr = DateTime.Parse(buchungSaldovortrag.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungSaldovortrag.KaldenderJahrMonat = DateTime.Parse(buchungSaldovortrag.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungSaldovortrag.WjMonat = DateTime.Parse(buchungSaldovortrag.BUCHUNGSDATUMTAG).Month;
                        }
                        // Two column names are accepted for the amount, and rows with a zero
                        // balance are skipped.
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("KontoblattGeschäftsjahr.Anfangssaldo_HW", out int_Index))
                        {
                             buchungSaldovortrag.BETRAG = Convert.ToDouble(Felder[int_Index].Replace("\"", string.Empty));

                            if ((buchungSaldovortrag.BETRAG == 0))
                            {
                                continue;
                            }
                        }
                        else if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Anfangssaldo_Hauswaehrung", out int_Index))
                        {
                            buchungSaldovortrag.BETRAG = Convert.ToDouble(Felder[int_Index].Replace("\"", string.Empty));

                            if ((buchungSaldovortrag.BETRAG == 0))
                            {
                                continue;
                            }
                        }

                        // Two column names are accepted for the debit/credit marker. "H" negates
                        // the amount, and BetragSaldovortrag receives the signed value.
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("KontoblattGeschäftsjahr.Anfangssaldo_S/H", out int_Index))
                        {
                           
                             buchungSaldovortrag.BetragVorzeichen = Felder[int_Index].Replace("\"", string.Empty);

                       

                        

                            if (buchungSaldovortrag.BetragVorzeichen == "H")
                            {
                                buchungSaldovortrag.BETRAG = buchungSaldovortrag.BETRAG * (-1);
                            }

                       

                         

                            buchungSaldovortrag.BetragSaldovortrag = buchungSaldovortrag.BETRAG;
                        }
                        else if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Soll/Haben-Kz.", out int_Index))
                        {
                            buchungSaldovortrag.BetragVorzeichen = Felder[int_Index].Replace("\"", string.Empty);



                            if (buchungSaldovortrag.BetragVorzeichen == "H")
                            {
                                buchungSaldovortrag.BETRAG = buchungSaldovortrag.BETRAG * (-1);
                            }


                            buchungSaldovortrag.BetragSaldovortrag = buchungSaldovortrag.BETRAG;
                        }


                        // Opening balances get no document number, a fixed text and BUCHUNGSSL 7.
                        buchungSaldovortrag.BELEGNR = String.Empty;

                        buchungSaldovortrag.BUCHUNGSTEXT = "Saldovortrag";
                     
                        buchungSaldovortrag.BUCHUNGSSL = "7";

                        // The type is judged on the old number times the multiplier, not on KONTO.
                        // With AltKonto 12000 and multiplier 10, 120000 is tested against the
                        // debtor range, then the creditor range; anything else is a ledger
                        // account.
                        if ((Convert.ToInt64(buchungSaldovortrag.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren) & (Convert.ToInt64(buchungSaldovortrag.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren))
                        {
                            buchungSaldovortrag.TypKonto = "D";
                        }
                        else if ((Convert.ToInt64(buchungSaldovortrag.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren) & (Convert.ToInt64(buchungSaldovortrag.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren))
                        {
                            buchungSaldovortrag.TypKonto = "K";
                        }
                        else
                        {
                            buchungSaldovortrag.TypKonto = "S";
                        }
                    
                    

                        // Each type gets its own opening-balance counter account from faktoren,
                        // and personal accounts get their prefix as in Buchungen.
                        if (buchungSaldovortrag.TypKonto == "D")
                        {
                            buchungSaldovortrag.KONTO = faktoren.Praefix_Debitor + buchungSaldovortrag.KONTO;
                            buchungSaldovortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (buchungSaldovortrag.TypKonto == "K")
                        {
                            buchungSaldovortrag.KONTO = faktoren.Praefix_Kreditor + buchungSaldovortrag.KONTO;
                            buchungSaldovortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else
                        {
                            buchungSaldovortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }

              

                        thirdPartyProvidersImport.ListeBuchung.Add(buchungSaldovortrag);
                    }
                    catch (Exception Ex)
                    {

                        // ErrorResult decides for each failing row: OK skips it, and any other
                        // answer ends the read, keeping the balances already added.
                        if (buchungSaldovortrag.ErrorResult(Ex, zähler).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }  
                }

                DatenZeilen.Clear();
            }
        }
    }
}
