/*
 * Recognises an export folder by its file names, derives one client record from index.xml,
 * GLAccounts.csv and the two person-account balance lists, and reads the selected CSV exports into
 * the caller's ThirdPartyProvidersImport. MandantenstammAusWirtschaftsjahr runs on its own and
 * returns the client entry; DatenEinlesen then loads every matching file into memory and
 * dispatches to private converters in a fixed order: master data, balances, then postings. Every
 * converter parses each line separately with TextFieldParser, lets ErrorResult decide whether a
 * failing row is skipped or ends the run, and appends to shared lists, so results accumulate
 * across calls. Unmappable accounts are collected in static hint lists on
 * ThirdPartyProvidersImport.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;
using System.Globalization;
using MsgBox = System.Windows.Forms.MessageBox;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Keeps no conversion data of its own between calls; apart from the settable flags and the
    /// encoding, every method works only on the arguments passed in.
    /// </summary>
    public class Exact : Datenkonverter.ThirdPartyProviders.IThirdPartyProvider
    {
        /// <summary>
        /// Constant answer to the interface; the posting converters below use
        /// faktoren.Neu_Skr_VerrechnungsKonto as contra account for single transactions and for
        /// yearly movements.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Fixed answers: neither cost accounting nor tax keys are supplied here, whatever the
        /// export contains.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Asset accounting is neither offered nor preselected, and DatenEinlesen has no branch
        /// that reads asset data.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// These flags are all fixed to enabled and preselected; the flags that DatenEinlesen
        /// actually tests are Chk_Debitoren, Chk_Kreditoren, Chk_Saldenlisten and Chk_Buchungen on
        /// faktoren.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }

        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }

        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }

        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// Client data is preselected but locked: enabled false, checked true.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }

        public bool chk_Mandant_Checked { get { return true; } }

        /// <summary>
        /// Open-item lists are neither offered nor read by any method here.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }

        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }

        public bool chk_Sachkonten_Checked { get { return true; } }

        /// <summary>
        /// Balance lists drive more than balances: the ledger, debtor and creditor master data
        /// below are built from them too.
        /// </summary>
        public bool chk_SaldenListen_Enabled { get { return true; } }

        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// The only settable UI flag with an initial value; it starts true.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Used by every File.ReadAllLines call here, in client detection and in DatenEinlesen; it
        /// must decode umlauts correctly, because one of the prefix matches on the account labels
        /// contains 'ä'.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// True because BuchungenFinance fills BU_FREIESFELD1 and BU_FREIESFELD2 from the
        /// transaction file.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        /// <summary>
        /// The posting converters consult kontenrahmen_Alt.SkipKonto_Check for every row and drop
        /// accounts it reports.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// Prefix handling is switched off completely: no replacing, no prepending, and both prefix
        /// values are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Relies on object.ToString, which this class does not override, so the value is the full
        /// type name; callers take Split('.').Last() of it to get the bare class name.
        /// </summary>
        public string NameDerKlasse
        {
            get { return ToString(); }
        }

        /// <summary>
        /// Returns true only when the given paths include all three required exports; each file
        /// name is lower-cased and tested with Contains, so extra characters around a target name
        /// still count, the directory part is ignored, and an empty sequence yields false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string kontenstamm = "glaccounts.csv";
            string FinanceBuchungen = "fintransactions.csv";
            string Index = "index.xml";

            bool Kontenstamm = false;
            bool financBuchungen = false;
            bool INDEX = false;

            foreach (string path in FremdanbieterInfos)
            {
                FileInfo fileinfo = new FileInfo(path);                

                if (fileinfo.Name.ToLower().Contains(FinanceBuchungen))
                    financBuchungen = true;
                if (fileinfo.Name.ToLower().Contains(kontenstamm))
                    Kontenstamm = true;
                if (fileinfo.Name.ToLower().Contains(Index))
                    INDEX = true;
            }

            // All three must be present; any one missing makes the provider decline the folder.
            return financBuchungen && Kontenstamm && INDEX;
        }

        /// <summary>
        /// Builds a new one-element list on every call; SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> embeddedProvider = new List<string>
            {
                "Exact Online"
            };

            return embeddedProvider;
        }

        /// <summary>
        /// True only for an exact, case-sensitive match of ProviderName against an entry of
        /// EmbeddedProvider; the loop stops at the first hit.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Formlaub_Vorhanden = false;

            List<string> embeddedProvider = EmbeddedProvider();

            foreach (string embProvider in embeddedProvider)
            {
                if (embProvider == ProviderName)
                {
                    Formlaub_Vorhanden = true;
                    break;
                }
            }

            return Formlaub_Vorhanden;

        }

        /// <summary>
        /// Produces a list that holds exactly one Mandantenstamm on every return path. The steps
        /// run in this order: validity check, guard against several ledger-account files, name,
        /// place and fiscal year from index.xml, special account numbers and number lengths from
        /// the account files, and finally stored client data from dtb_mandant2.csv. Early returns
        /// carry an empty Mandantennummer.
        /// </summary>
        public List<Common.Parameter.Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Common.Parameter.Faktoren faktoren)
        {
            // Kept in this casing because the index.xml lookup below compares the URL text with an
            // exact string match; the file searches use the lower-cased form, which makes no
            // difference to Windows file-name matching.
            string kontenstamm = "GLAccounts.csv";
            string Index = "index.xml";

            TelroVo.Toolbox.Common.Parameter.Analyse analyse = new TelroVo.Toolbox.Common.Parameter.Analyse();

            List<Common.Parameter.Mandantenstamm> mandantenstamm = new List<Common.Parameter.Mandantenstamm>();
            List<string> liste_12Monate = new List<string>();
            FileInfo dir;
            TelroVo.Toolbox.Common.Parameter.Mandantenstamm mandStamm = new TelroVo.Toolbox.Common.Parameter.Mandantenstamm();

            // Only the manual mode runs the external check that sets mandStamm.Result; any other
            // ErkennungArt value counts as passed.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandStamm);
            else
                mandStamm.Result = true;

            // A failed check returns early only when ErrorResult answers "OK"; any other answer
            // skips the whole else part and goes straight to the dtb_mandant2.csv lookup at the
            // end.
            if (mandStamm.Result == false)
            {
                if(analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandStamm.Mandantennummer = string.Empty;                    
                    mandantenstamm.Add(mandStamm);
                    return mandantenstamm;
                }
            }
            else
            {
                List<string> listeGlAccounts = new List<string>();
                listeGlAccounts = System.IO.Directory.EnumerateFiles(PathZeitraum, kontenstamm.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                
                // With two or more GLAccounts.csv files below PathZeitraum the count is reported
                // through Error_AnzahlJahre_Result and the entry comes back with Result false;
                // zero files pass this guard and only leave the special-account search further
                // down without input.
                if (listeGlAccounts.Count > 1)
                {
                    mandStamm.Error_AnzahlJahre_Result(listeGlAccounts.Count, NameDerKlasse.Split('.').Last()).ToString();
                    listeGlAccounts.Clear();
                    mandStamm.Mandantennummer = string.Empty;                
                    mandStamm.Result = false;
                    mandantenstamm.Add(mandStamm);
                    return mandantenstamm;
                }

                try
                {                
                    // Every index.xml in the tree is processed, and each one overwrites the same
                    // mandStamm fields, so with several files the last one enumerated wins; any
                    // exception in this block, such as malformed XML, is shown in a message box
                    // and the method goes on with the account data.
                    foreach (string file in System.IO.Directory.EnumerateFiles(PathZeitraum, Index, System.IO.SearchOption.AllDirectories))
                    {
                        dir = new FileInfo(file);
                        string Dir = dir.Directory.Name;

                        List<string> ListeFibu = new List<string>();
                        
                        
                        XmlDocument docIdx = new XmlDocument();
                        docIdx.Load(dir.FullName);
                        // Each DataSupplier element supplies one advisor name and place.
                        XmlNodeList xmlList = docIdx.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < xmlList.Count; i++)
                        {
                            // Removing every '/' turns each closing tag into the same text as its
                            // opening tag, so the split below meets each tag name twice.
                            ListeFibu.Add(xmlList[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < ListeFibu.Count; i++)
                        {
                            // For InnerXml shaped like
                            // <Name>A<Name><Location>B<Location><Comment>..., splitting gives "",
                            // A, "", B, ..., so index 1 is the name and index 3 the place; this
                            // relies on Name coming first and Location directly after it.
                            string[] delimiterFibu = new string[] { "<Name>", "<Location>", "<Comment>" };
                            string[] test = ListeFibu[i].Split(delimiterFibu, StringSplitOptions.None);
                            // InnerXml keeps the XML escape for an ampersand, so "&amp;" is
                            // replaced by the word "und" rather than turned back into '&'.
                            string beratername = test[1].Replace("&amp;", "und");
                            string ort = test[3];

                            // With several DataSupplier elements each iteration overwrites these
                            // fields, leaving the values of the last one.
                            mandStamm.Name1 = beratername;
                            mandStamm.Kurzbezeichnung = beratername;
                            mandStamm.Ort = ort;
                            mandStamm.PathOriginalFibu = dir.DirectoryName;
                            Zeitraum zeit = new Zeitraum();
                            List<Zeitraum> zeitListe = new List<Zeitraum>();
                            // Reloads the same index.xml for the table lookup; it is parsed again
                            // for every DataSupplier entry.
                            XmlDocument doc = new XmlDocument();
                            doc.Load(dir.FullName);

                            // Selects every Table below any Media element; only the table whose
                            // URL equals the ledger-account file name supplies the fiscal year.
                            XmlNodeList xmlTables = doc.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                foreach (XmlNode node in xmlTables)
                                {

                                    // SelectSingleNode returns null for a Table without a URL
                                    // element, and reading InnerText on it throws; the outer catch
                                    // then ends the whole table loop, not just this table, and
                                    // zeitListe keeps what it has so far.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == kontenstamm)
                                    {
                                        XmlNode val = node.SelectSingleNode("Validity");
                                        try
                                        {

                                            // Takes the first Validity child that has both From
                                            // and To: a child missing either throws inside the
                                            // inner try and is skipped with continue, and the
                                            // break after a successful read ends the search.
                                            foreach (XmlNode val1 in val.ChildNodes)
                                            {
                                                zeit = new Zeitraum();
                                                zeit.Datei = kontenstamm;
                                                try
                                                {
                                                    zeit.Anfang = val1.SelectSingleNode("From").InnerText;
                                                    zeit.Ende = val1.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception) { continue; }
                                                zeitListe.Add(zeit);
                                                break;
                                            }

                                        }
                                        catch (Exception) { }
                                    }
                                }
                            }
                            catch (Exception) { }


                            List<string> liste = new List<string>();
                            // Only the first collected period is used; the break ends the loop
                            // after WjBeginn and WjEnde are set.
                            foreach (Zeitraum x in zeitListe)
                            {
                                liste.Add(x.Anfang + ";" + x.Ende);
                                mandStamm.WjBeginn = x.Anfang;
                                mandStamm.WjEnde = x.Ende;
                                break;
                            }

                            // Expects a ten-character date with day, month and year at positions
                            // 0, 3 and 6, so a value shaped DD.MM.YYYY gives Tag DD, Monat MM and
                            // Jahr YYYY; a shorter string throws and lands in the message-box
                            // catch. Jahr follows the start year.
                            mandStamm.WjBeginnTag = mandStamm.WjBeginn.Substring(0, 2);
                            mandStamm.WjBeginnMonat = mandStamm.WjBeginn.Substring(3, 2);
                            mandStamm.WjBeginnJahr = mandStamm.WjBeginn.Substring(6, 4);
                            mandStamm.Jahr = mandStamm.WjBeginnJahr;
                            mandStamm.WjEndeTag = mandStamm.WjEnde.Substring(0, 2);
                            mandStamm.WjEndeMonat = mandStamm.WjEnde.Substring(3, 2);
                            mandStamm.WjEndeJahr = mandStamm.WjEnde.Substring(6, 4);

                            mandStamm.PathOriginalFibu = dir.DirectoryName;


                            // Last segment of the full type name, i.e. the bare class name.
                            mandStamm.Provider = NameDerKlasse.Split('.').Last();



                        }
                    }
                }
                catch (Exception ex)
                {
                    MsgBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                }

                // Second phase: special account numbers from GLAccounts.csv and account-number
                // lengths from the receivable and payable balance lists. Every exception here is
                // swallowed, so the entry still reaches the final Add with whatever had been set
                // before the failure.
                try
                {
                    List<string> listeAccounts = new List<string>();
                    List<string> listeTemp = new List<string>();
                    List<string> listeALeerZeichen = new List<string>();
                    List<string> listeARechtesSachkonto = new List<string>();
                    List<int> listeSachkontenaenge = new List<int>();
                    List<int> listeDebitorenkontenaenge = new List<int>();
                    List<int> listeKreditorenkontenaenge = new List<int>();


                    // Searched again; because of the guard above at most one file is found, so
                    // index 0 is the only file read.
                    listeGlAccounts = System.IO.Directory.EnumerateFiles(PathZeitraum, kontenstamm.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (listeGlAccounts.Count > 0)
                    {
                        // Column 1 holds the label that the prefixes below are matched against,
                        // column 0 the account number that is taken.
                        int spalteKzSachkBuchhalt = 1;
                        int spaleteKonto = 0;

                        string RKtoAlt = string.Empty;
                        string BKtoAlt = string.Empty;
                        string BWBRANDKtoAlt = string.Empty;
                        string KVKtoAlt = string.Empty;
                        string EDVAnlKtoAlt = string.Empty;
                        string RWBSY208KtoAlt = string.Empty;
                        string OVKtoAlt = string.Empty;

                        listeTemp = System.IO.File.ReadAllLines(listeGlAccounts[0], encoding).ToList();
                        for (int i = 0; i < listeTemp.Count; i++)
                        {                        
                            // Each of the seven scans takes the first row whose column-1 text,
                            // with quotes removed and lower-cased, starts with the given prefix
                            // and stores that row's column-0 number; a prefix that matches no row
                            // leaves its variable empty.
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {

                                RKtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);                           
                                // The Int64 round trip strips leading zeros, e.g. "0001200"
                                // becomes "1200"; a non-numeric value throws and ends the whole
                                // block through the swallowing catch.
                                RKtoAlt = Convert.ToString(Convert.ToInt64(RKtoAlt));
                                break;
                            }
                        }

                        for (int i = 0; i < listeTemp.Count; i++)
                        {
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {

                                BKtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);
                                BKtoAlt = Convert.ToString(Convert.ToInt64(BKtoAlt));
                                break;
                            }
                        }

                        for (int i = 0; i < listeTemp.Count; i++)
                        {
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {

                                BWBRANDKtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);
                                BWBRANDKtoAlt = Convert.ToString(Convert.ToInt64(BWBRANDKtoAlt));
                                break;
                            }
                        }

                        for (int i = 0; i < listeTemp.Count; i++)
                        {
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {

                                KVKtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);
                                KVKtoAlt = Convert.ToString(Convert.ToInt64(KVKtoAlt));
                                break;
                            }
                        }

                        for (int i = 0; i < listeTemp.Count; i++)
                        {
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {

                                EDVAnlKtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);
                                EDVAnlKtoAlt = Convert.ToString(Convert.ToInt64(EDVAnlKtoAlt));
                                break;
                            }
                        }

                        for (int i = 0; i < listeTemp.Count; i++)
                        {
                            // This literal contains 'ä', so it only matches when encoding decodes
                            // the file's umlaut as such.
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {

                                RWBSY208KtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);
                                RWBSY208KtoAlt = Convert.ToString(Convert.ToInt64(RWBSY208KtoAlt));
                                break;
                            }
                        }

                        for (int i = 0; i < listeTemp.Count; i++)
                        {
                            if (listeTemp[i].Split(';').ElementAt(spalteKzSachkBuchhalt).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {

                                OVKtoAlt = listeTemp[i].Split(';').ElementAt(spaleteKonto).Replace("\"", string.Empty);
                                OVKtoAlt = Convert.ToString(Convert.ToInt64(OVKtoAlt));
                                break;
                            }
                        }

                        // Hands all seven numbers, empty ones included, to SkrParameter in this
                        // fixed order; the argument order must stay aligned with that method when
                        // a search is added.
                        mandStamm.SkrParameter(mandStamm, RKtoAlt, BKtoAlt, BWBRANDKtoAlt, KVKtoAlt, EDVAnlKtoAlt, RWBSY208KtoAlt, OVKtoAlt);

                        // Art_Laenge_Sachkonten is set only when SkrParameter produced a
                        // LaengeSachkonten value; otherwise it keeps its earlier value.
                        if (!string.IsNullOrEmpty(mandStamm.LaengeSachkonten))
                            mandStamm.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    // Each row contributes the character length of its column-1 account number
                    // with quotes removed, e.g. "10001" adds 5; a header row, if the file has one,
                    // contributes the length of its title as well.
                    listeALeerZeichen = System.IO.Directory.EnumerateFiles(PathZeitraum, "balancesaccountsreceivable.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (listeALeerZeichen.Count > 0)
                    {


                        // Only the first file found is read if several exist.
                        listeARechtesSachkonto = System.IO.File.ReadAllLines(listeALeerZeichen.FirstOrDefault(), encoding).ToList();
                        for (int i = 0; i < listeARechtesSachkonto.Count; i++)
                        {
                            listeDebitorenkontenaenge.Add(Convert.ToInt32(listeARechtesSachkonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                            listeSachkontenaenge.Add(Convert.ToInt32(listeARechtesSachkonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                        }
                    }
                    listeALeerZeichen.Clear();

                    listeALeerZeichen = System.IO.Directory.EnumerateFiles(PathZeitraum, "balancesaccountspayable.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (listeALeerZeichen.Count > 0)
                    {
                        listeARechtesSachkonto = System.IO.File.ReadAllLines(listeALeerZeichen.FirstOrDefault(), encoding).ToList();
                        for (int i = 0; i < listeARechtesSachkonto.Count; i++)
                        {
                            listeKreditorenkontenaenge.Add(Convert.ToInt32(listeARechtesSachkonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                            listeSachkontenaenge.Add(Convert.ToInt32(listeARechtesSachkonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Length));
                        }
                    }

                    // Receivable lengths are the debtors', payable lengths the creditors';
                    // listeSachkontenaenge holds both for the person-account length.
                    // Result is tested right after this call; when it is false the entry is
                    // returned with an empty Mandantennummer and the dtb_mandant2.csv lookup is
                    // skipped.
                    mandStamm.Personen_Laengen(mandStamm, listeDebitorenkontenaenge, listeKreditorenkontenaenge, listeSachkontenaenge);

                    if (!mandStamm.Result)
                    {                    
                        mandStamm.Mandantennummer = string.Empty;
                        mandantenstamm.Add(mandStamm);                    
                        return mandantenstamm;
                    }

                    // Art_Laenge_Personenkonten is only set when a person-account length is
                    // present after Personen_Laengen.
                    if (!string.IsNullOrEmpty(mandStamm.LaengePersonenkonten))
                        mandStamm.Art_Laenge_Personenkonten = "ermittelt";

                    listeALeerZeichen.Clear();
                    listeDebitorenkontenaenge.Clear();
                    listeKreditorenkontenaenge.Clear();
                    listeSachkontenaenge.Clear();
                    listeGlAccounts.Clear();
                    listeAccounts.Clear();
                    listeARechtesSachkonto.Clear();
                }
                catch (Exception) { }
            }

            // Reached on success, after a swallowed exception, and when the manual check failed
            // with a non-OK answer; every dtb_mandant2.csv path found below PathZeitraum is passed
            // to MandantenstammGespeichert together with the detected entry.
            List<string> ListeMandantendaten = new List<string>();
            ListeMandantendaten = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();


            if (ListeMandantendaten.Count > 0)
                mandStamm.MandantenstammGespeichert(mandStamm, ListeMandantendaten);

            // The single entry is added here, so the caller always gets a one-element list.
            mandantenstamm.Add(mandStamm);

            return mandantenstamm;
        }

        /// <summary>
        /// Loads every selected CSV from faktoren.Path_Import and its subfolders into memory first,
        /// then converts in a fixed order: ledger accounts with balances, debtors with balances,
        /// creditors with balances, then postings. A read failure shows a message box and leaves
        /// that list empty while its path stays set, so the converter still runs, just on no rows.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, Common.Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fileInfo;

            List<String> listeOriginalAdressen = new List<String>();
            List<String> listeOriginalBuchungenFinance = new List<String>();
            List<String> listeOriginalSaldenlisteSachkonten = new List<String>();
            List<String> listeOriginalSaldenlisteDebitoren = new List<String>();
            List<String> listeOriginalSaldenlisteKreditoren = new List<String>();

            string path_Adressen = string.Empty;
            string path_Saldenliste_Sachkonten = string.Empty;
            string path_Saldenliste_Debitoren = string.Empty;
            string path_Saldenliste_Kreditoren = string.Empty;
            string path_Buchungen_Forderungen = string.Empty;
            
            

            // Names are compared in lower case with Equals, so only exact file names count here,
            // stricter than the Contains test in CanConvert; if the tree holds two files with the
            // same name, the one enumerated last replaces the earlier content.
            foreach (string file in System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(file);

                if (fileInfo.Name.ToLower().Equals("accounts.csv"))
                {
                    // Addresses are needed only for debtor and creditor master data; without
                    // either flag the list stays empty and those records get no address fields.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        path_Adressen = fileInfo.FullName;
                        try
                        {
                            listeOriginalAdressen = System.IO.File.ReadAllLines(path_Adressen, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            MsgBox.Show(ex.Message, "Hinweis Import Adressdaten", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (fileInfo.Name.ToLower().Equals("balancesglaccounts.csv"))
                {
                    // All three balance lists depend on Chk_Saldenlisten alone; with it off, no
                    // ledger, debtor or creditor master data is built either, because those
                    // converters read the balance lists.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste_Sachkonten = fileInfo.FullName;
                        try
                        {
                            listeOriginalSaldenlisteSachkonten = System.IO.File.ReadAllLines(path_Saldenliste_Sachkonten, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            MsgBox.Show(ex.Message, "Hinweis Import Saldenliste Sachkonten", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }


                    }
                }
                else if (fileInfo.Name.ToLower().Equals("balancesaccountsreceivable.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste_Debitoren = fileInfo.FullName;
                        try
                        {
                            listeOriginalSaldenlisteDebitoren = System.IO.File.ReadAllLines(path_Saldenliste_Debitoren, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            MsgBox.Show(ex.Message, "Hinweis Import Saldenliste Debitoren", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (fileInfo.Name.ToLower().Equals("balancesaccountspayable.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste_Kreditoren = fileInfo.FullName;
                        try
                        {
                            listeOriginalSaldenlisteKreditoren = System.IO.File.ReadAllLines(path_Saldenliste_Kreditoren, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            MsgBox.Show(ex.Message, "Hinweis Import Saldenliste Kreditoren", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (fileInfo.Name.ToLower().Equals("fintransactions.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen_Forderungen = fileInfo.FullName;
                        try
                        {
                            listeOriginalBuchungenFinance = System.IO.File.ReadAllLines(path_Buchungen_Forderungen, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            MsgBox.Show(ex.Message, "Hinweis Import Buchungen Finance", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
                }               
            }

            // Stammdaten
            if (!string.IsNullOrEmpty(path_Saldenliste_Sachkonten))
            {
                // Ledger-account master data is built from the balance list, not from
                // GLAccounts.csv; a non-empty path means the file was found and selected.
                Sachkonten(listeOriginalSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                SaldenlisteSachkonten(listeOriginalSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Debtor master records need both the receivable balance list and the address list
            // read above; balances follow from the same lines.
            if (!string.IsNullOrEmpty(path_Saldenliste_Debitoren))
            {
                Debitoren(listeOriginalSaldenlisteDebitoren, listeOriginalAdressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                SaldenlisteDebitoren(listeOriginalSaldenlisteDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_Saldenliste_Kreditoren))
            {
                Kreditoren(listeOriginalSaldenlisteKreditoren, listeOriginalAdressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                SaldenlisteKreditoren(listeOriginalSaldenlisteKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Buchungen
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Mode 0 builds one posting per row of fintransactions.csv; mode 1 builds summary
                // postings from the three balance lists instead; any other value creates no
                // postings at all.
                if (!string.IsNullOrEmpty(path_Buchungen_Forderungen))
                    BuchungenFinance(listeOriginalBuchungenFinance, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Each balance list produces postings only if it was read, so a missing list
                // silently leaves those accounts without postings.
                if (!string.IsNullOrEmpty(path_Saldenliste_Sachkonten))
                    Buchungen_SaldenlisteSachkonten(listeOriginalSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                if (!string.IsNullOrEmpty(path_Saldenliste_Debitoren))
                    Buchungen_SaldenlisteDebitoren(listeOriginalSaldenlisteDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                if (!string.IsNullOrEmpty(path_Saldenliste_Kreditoren))
                    Buchungen_SaldenlisteKreditoren(listeOriginalSaldenlisteKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

        }

        #region Finance ==========================================================================================================

        #region Stammdaten

        /// <summary>
        /// Turns each row of the ledger balance list into a Sachkonto, with column 1 as account and
        /// column 2 as label. Rows whose converted number is not numeric are rejected, and a
        /// converted number containing '.' becomes a main account plus a separate Unterkonto. Both
        /// shared lists are sorted numerically at the end, which needs every KONTO to be an Int64
        /// string.
        /// </summary>
        private void Sachkonten(List<String> listeOriginalSachkonten, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int x = 0; x < listeOriginalSachkonten.Count; x++)
            {
                Common.Parameter.Sachkonto stammSachkonten = new Common.Parameter.Sachkonto();
                Common.Parameter.Unterkonto stammUnterkonten = new Common.Parameter.Unterkonto();

                string[] Trennzeichen;

                StringReader stringReader;

                // Parses one line at a time, first honouring quoted fields; if that throws, for
                // instance on an unbalanced quote, the same line is parsed again with quotes taken
                // literally so it is still split on ';'.
                try
                {
                    stringReader = new StringReader(listeOriginalSachkonten[x]);
                    // The braces after the constructor form an ordinary statement block, not an
                    // object initializer; the settings work because they run before ReadFields.
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalSachkonten[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    stammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The double round trip normalises a numeric value, e.g. "0480" becomes "480",
                    // while text that does not parse is kept as it is.
                    stammSachkonten.AltKonto = Trennzeichen[1].Replace("\"", "");
                    if (double.TryParse(stammSachkonten.AltKonto, out _))
                        stammSachkonten.AltKonto = Convert.ToString(Convert.ToDouble(stammSachkonten.AltKonto));

                    // KrWechselAktiv is passed to the converter and also decides below whether an
                    // unmapped result is reported or dropped silently.
                    stammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonten.AltKonto, faktoren.KrWechselAktiv);

                    // A non-numeric result means no mapping: without KrWechselAktiv the record is
                    // flagged Abgelehnt and put in the static hint list, with it the row is
                    // skipped without a trace.
                    if (!double.TryParse(stammSachkonten.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammSachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }

                    }

                    stammSachkonten.KURZBEZ = Trennzeichen[2].Replace("\"", "");
                    stammSachkonten.BEZEICHNUNG = Trennzeichen[2].Replace("\"", "");

                    // A converted number like "1200.5" splits into main account "1200" and sub
                    // part "5"; the Unterkonto then takes the label, and the Sachkonto itself
                    // keeps empty labels.
                    string[] Sach_Unterkonto = stammSachkonten.KONTO.Split('.');

                    if (Sach_Unterkonto.Length > 1)
                    {
                        stammSachkonten.KONTO = Sach_Unterkonto[0];
                        stammUnterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Sach_Unterkonto[1], stammSachkonten.BEZEICHNUNG, Sach_Unterkonto[0]);
                        stammSachkonten.KURZBEZ = "";
                        stammSachkonten.BEZEICHNUNG = "";
                    }

                    // Only a numeric KONTO is handed to Sachkonto_Nummern_Erweitern.
                    if (double.TryParse(stammSachkonten.KONTO, out _))
                        stammSachkonten.Sachkonto_Nummern_Erweitern(stammSachkonten, faktoren);

                    stammSachkonten.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonten);

                    // The Unterkonto is kept only when UnterkontoSachkontoErmitteln marked it with
                    // SATZARTUKTO "UK"; for plain accounts the untouched object is discarded.
                    if (stammUnterkonten.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonten);

                }
                catch (Exception ex)
                {
                    // ErrorResult decides per failing row: "OK" skips the row, anything else
                    // returns at once, which also skips the sorting below.
                    if (stammSachkonten.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        return;

                }
            }

            // Sortieren
            try
            {
                // Sorting converts every KONTO with Convert.ToInt64, so one non-numeric number
                // aborts the sort, leaves the list in insertion order and shows a message box;
                // entries added by earlier calls to the shared list are sorted as well.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

                // Unterkonten are ordered by their own KONTO in the same way and fail the same way
                // on text.
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                MsgBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        /// <summary>
        /// Builds debtor records from the receivable balance list and enriches them with address
        /// data from accounts.csv. Each number passes through the person-account converter, the
        /// optional multiplier and a range check against the target debtor range before the address
        /// lookup.
        /// </summary>
        private void Debitoren(List<String> listeOriginalDebitoren, List<String> listeOriginalAdressen, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int x = 0; x < listeOriginalDebitoren.Count; x++)
            {
                Common.Parameter.Personenkonto stamm_Debitoren = new Common.Parameter.Personenkonto();

                string[] Trennzeichen;

                StringReader stringReader;

                // Same two-pass parse as in Sachkonten: quoted first, literal quotes on failure.
                try
                {
                    stringReader = new StringReader(listeOriginalDebitoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalDebitoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    stamm_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm_Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Column 1 is the old debtor number; the double round trip strips leading
                    // zeros from numeric values.
                    stamm_Debitoren.AltKonto = Trennzeichen[1].Replace("\"", "");
                    if (double.TryParse(stamm_Debitoren.AltKonto, out _))
                        stamm_Debitoren.AltKonto = Convert.ToString(Convert.ToDouble(stamm_Debitoren.AltKonto));

                    stamm_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_Debitoren.AltKonto, faktoren.KrWechselAktiv);

                    // Unmapped numbers are rejected or dropped exactly as for ledger accounts,
                    // depending on KrWechselAktiv.
                    if (!double.TryParse(stamm_Debitoren.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stamm_Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Debitoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }
                    else
                    {
                        // With Multiplikator_Personenkonten above 1 the number is scaled, e.g.
                        // 12345 with factor 10 becomes 123450; the range test and the address
                        // match below both use the scaled value.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            stamm_Debitoren.KONTO = Convert.ToString(Convert.ToInt64(stamm_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);


                        // The bounds are inclusive. Out of range, Error_Multiplizieren asks the
                        // user: OK files the record in the hint list and moves on, any other
                        // answer ends the whole conversion and also skips the sort.
                        if (Convert.ToInt64(stamm_Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stamm_Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (stamm_Debitoren.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Debitoren);
                                continue;
                            }
                            else { return; }

                        }
                    }

                    // Column 2 fills both the full and the short label.
                    stamm_Debitoren.BEZEICHNUNG = Trennzeichen[2].Replace("\"", "");
                    stamm_Debitoren.KURZBEZ = Trennzeichen[2].Replace("\"", "");


                    // Linear search for the first accounts.csv row whose column 0, quotes removed,
                    // equals the converted and possibly scaled KONTO; address fields are only set
                    // on a match.
                    for (int y = 0; y < listeOriginalAdressen.Count; y++)
                    {
                        if (stamm_Debitoren.KONTO == listeOriginalAdressen[y].Split(';').ElementAt(0).Replace("\"", ""))
                        {
                            stamm_Debitoren.PLZ = listeOriginalAdressen[y].Split(';').ElementAt(7).Replace("\"", "");
                            stamm_Debitoren.ORT = listeOriginalAdressen[y].Split(';').ElementAt(8).Replace("\"", "");
                            // Street is column 4, a space, then columns 5 and 6 joined without
                            // separator; quotes are removed after joining.
                            stamm_Debitoren.STRASSE = (listeOriginalAdressen[y].Split(';').ElementAt(4) + " " +
                                listeOriginalAdressen[y].Split(';').ElementAt(5) + listeOriginalAdressen[y].Split(';').ElementAt(6)).Replace("\"", "");
                            // Every "DE" in the value is replaced by "D", so "DE" becomes "D",
                            // while LandIsoCode keeps the value from column 9 unchanged.
                            stamm_Debitoren.LAND = listeOriginalAdressen[y].Split(';').ElementAt(9).Replace("DE", "D").Replace("\"", "");
                            stamm_Debitoren.LandIsoCode = listeOriginalAdressen[y].Split(';').ElementAt(9).Replace("\"", "");
                            stamm_Debitoren.Landname = listeOriginalAdressen[y].Split(';').ElementAt(10).Replace("\"", "");
                            stamm_Debitoren.EMAIL = listeOriginalAdressen[y].Split(';').ElementAt(13).Replace("\"", "");
                            stamm_Debitoren.TELEFON1 = listeOriginalAdressen[y].Split(';').ElementAt(16).Replace("\"", "");
                            stamm_Debitoren.TELEFAX = listeOriginalAdressen[y].Split(';').ElementAt(15).Replace("\"", "");
                            stamm_Debitoren.BEZEICHNUNG2 = listeOriginalAdressen[y].Split(';').ElementAt(25).Replace("\"", "");
                            stamm_Debitoren.USTID = listeOriginalAdressen[y].Split(';').ElementAt(39).Replace("\"", "");
                            stamm_Debitoren.AdressGueltigVon = listeOriginalAdressen[y].Split(';').ElementAt(47).Replace("\"", "");
                            break;
                        }

                    }

                    // Records without an address match are added too, just without address fields
                    // set here.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stamm_Debitoren);

                }
                catch (Exception ex)
                {
                    // "OK" skips the failing row, any other answer returns and skips the sorting.
                    if (stamm_Debitoren.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // Sortieren
            try
            {
                // Numeric sort of the shared debtor list; a non-numeric KONTO aborts it and shows
                // a message box.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                MsgBox.Show(ex.Message, "Hinweis Sortieren Debitoren");
            }
        }

        /// <summary>
        /// Same steps as Debitoren, applied to the payable balance list, with the creditor range
        /// Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren and ListeStammKreditoren as target; the
        /// same accounts.csv columns supply the address.
        /// </summary>
        private void Kreditoren(List<String> listeOriginalKreditoren, List<String> listeOriginalAdressen, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int x = 0; x < listeOriginalKreditoren.Count; x++)
            {
                Common.Parameter.Personenkonto stamm_Kreditoren = new Common.Parameter.Personenkonto();

                string[] Trennzeichen;

                StringReader stringReader;

                try
                {
                    stringReader = new StringReader(listeOriginalKreditoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalKreditoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };

                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    stamm_Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm_Kreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    stamm_Kreditoren.AltKonto = Trennzeichen[1].Replace("\"", "");
                    if (double.TryParse(stamm_Kreditoren.AltKonto, out _))
                        stamm_Kreditoren.AltKonto = Convert.ToString(Convert.ToDouble(stamm_Kreditoren.AltKonto));

                    // The same person-account converter as for debtors; only the range test below
                    // tells creditors apart.
                    stamm_Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_Kreditoren.AltKonto, faktoren.KrWechselAktiv);

                    if (!double.TryParse(stamm_Kreditoren.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stamm_Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Kreditoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }

                    }
                    else
                    {
                        // Scaling works as for debtors, e.g. 7001 with factor 10 becomes 70010
                        // before the range test.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            stamm_Kreditoren.KONTO = Convert.ToString(Convert.ToInt64(stamm_Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);


                        // Inclusive creditor range; the user answer decides between a hint-list
                        // entry and ending the conversion.
                        if (Convert.ToInt64(stamm_Kreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stamm_Kreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (stamm_Kreditoren.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Kreditoren);
                                continue;
                            }
                            else { return; }

                        }
                    }



                    stamm_Kreditoren.BEZEICHNUNG = Trennzeichen[2].Replace("\"", "");
                    stamm_Kreditoren.KURZBEZ = Trennzeichen[2].Replace("\"", "");

                    // Address lookup on the same accounts.csv rows and columns as for debtors,
                    // matched on the scaled KONTO.
                    for (int y = 0; y < listeOriginalAdressen.Count; y++)
                    {
                        if (stamm_Kreditoren.KONTO == listeOriginalAdressen[y].Split(';').ElementAt(0).Replace("\"", ""))
                        {
                            stamm_Kreditoren.PLZ = listeOriginalAdressen[y].Split(';').ElementAt(7).Replace("\"", "");
                            stamm_Kreditoren.ORT = listeOriginalAdressen[y].Split(';').ElementAt(8).Replace("\"", "");
                            stamm_Kreditoren.STRASSE = (listeOriginalAdressen[y].Split(';').ElementAt(4) + " " +
                                listeOriginalAdressen[y].Split(';').ElementAt(5) + listeOriginalAdressen[y].Split(';').ElementAt(6)).Replace("\"", "");
                            stamm_Kreditoren.LAND = listeOriginalAdressen[y].Split(';').ElementAt(9).Replace("DE", "D").Replace("\"", "");
                            stamm_Kreditoren.LandIsoCode = listeOriginalAdressen[y].Split(';').ElementAt(9).Replace("\"", "");
                            stamm_Kreditoren.Landname = listeOriginalAdressen[y].Split(';').ElementAt(10).Replace("\"", "");
                            stamm_Kreditoren.EMAIL = listeOriginalAdressen[y].Split(';').ElementAt(13).Replace("\"", "");
                            stamm_Kreditoren.TELEFON1 = listeOriginalAdressen[y].Split(';').ElementAt(16).Replace("\"", "");
                            stamm_Kreditoren.TELEFAX = listeOriginalAdressen[y].Split(';').ElementAt(15).Replace("\"", "");
                            stamm_Kreditoren.BEZEICHNUNG2 = listeOriginalAdressen[y].Split(';').ElementAt(25).Replace("\"", "");
                            stamm_Kreditoren.USTID = listeOriginalAdressen[y].Split(';').ElementAt(39).Replace("\"", "");
                            stamm_Kreditoren.AdressGueltigVon = listeOriginalAdressen[y].Split(';').ElementAt(47).Replace("\"", "");
                            break;
                        }

                    }

                    // Added whether or not an address row matched.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stamm_Kreditoren);

                }
                catch (Exception ex)
                {
                    if (stamm_Kreditoren.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // Sortieren
            try
            {
                // Numeric sort of the shared creditor list, with the same failure behaviour as for
                // debtors.
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                MsgBox.Show(ex.Message, "Hinweis Sortieren Kreditoren");
            }
        }

        /// <summary>
        /// Turns each fintransactions.csv row into one posting against Neu_Skr_VerrechnungsKonto.
        /// Rows are dropped for their Vorgangsart, for accounts on the skip list, when no account
        /// can be found and when the amount is zero; certain paired rows also get a negated copy
        /// through Umkehrbuchung.
        /// </summary>
        private void BuchungenFinance(List<String> listeOriginalBuchungenFinance, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
            // Amounts are read with en-US rules, so '.' is the decimal separator whatever the
            // machine culture, e.g. "-150.25" gives -150.25.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

            for (int x = 0; x < listeOriginalBuchungenFinance.Count; x++)
            {
                Common.Parameter.Buchung buchung_Neu = new Common.Parameter.Buchung();
                Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                string[] Trennzeichen;

                // Same two-pass parse as in the master-data converters.
                try
                {
                    stringReader = new StringReader(listeOriginalBuchungenFinance[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalBuchungenFinance[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {


                    buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;

                    string Vorgangsart = Trennzeichen[12].Replace("\"", "");  // Liste an Voranfangsarten, die nicht importiert werden sollen
                    if (Vorgangsart == "120") { continue; }

                    // Column 18 is only consulted at the end, together with Vorgangsart, to decide
                    // on a reversal copy.
                    string KennzeichenBSPaar = Trennzeichen[18].Replace("\"", "");  // 1 oder 2

                    // Column 28 is optional: empty leaves PaarigeBuchungID at 0, while a
                    // non-numeric value throws into the row catch.
                    long PaarigeBuchungID = 0;
                    if(!string.IsNullOrEmpty(Trennzeichen[28].Replace("\"","")))
                        PaarigeBuchungID = Convert.ToInt64(Trennzeichen[28].Replace("\"", ""));
                       
                    // Column 23 must be an integer, since Convert.ToInt64 throws on anything else;
                    // the result already has no leading zeros, so the double round trip below
                    // leaves it unchanged.
                    buchung_Neu.AltKonto = Convert.ToInt64(Trennzeichen[23].Replace("\"", "")).ToString();

                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        buchung_Neu.AltKonto = Convert.ToString(Convert.ToDouble(buchung_Neu.AltKonto));

                    bool skipKonto = false;

                    // SkipKonto_Check gets the number in Int64 form; reported accounts produce no
                    // posting and no hint entry.
                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung_Neu.AltKonto).ToString());
                    else
                       skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung_Neu.AltKonto);

                    if (skipKonto)
                        continue;


                    // Ermitteln_Konto derives the target account and may set Abgelehnt; a result
                    // of 0 falls back to PaarigeBuchungID, e.g. KONTO 0 with column 28 = 5120
                    // gives KONTO "5120", and with both 0 the row is dropped.
                    buchung_Neu.KONTO = buchung_Neu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stamm_Unterkonten).ToString();

                    if (Convert.ToInt64(buchung_Neu.KONTO) == 0 && Convert.ToInt64(PaarigeBuchungID) == 0)
                        continue;
                    else if (Convert.ToInt64(buchung_Neu.KONTO) == 0 && Convert.ToInt64(PaarigeBuchungID) > 0)
                        buchung_Neu.KONTO = PaarigeBuchungID.ToString();

                    // Rejected rows go to the static hint list and produce no posting.
                    if (buchung_Neu.Abgelehnt)
                    {

                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung_Neu);
                        continue;
                    }

                    buchung_Neu.AltGegenkonto = string.Empty;                               // Buchungen, die direkt gegen die Sachkonten gehen, werden mit dem Verrechnungskonto versehen
                    // Every transaction posting gets the same contra account, so the individual
                    // lines only balance through Neu_Skr_VerrechnungsKonto.
                    buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    // Column 8 is the voucher date; Convert.ToDateTime and DateTime.Parse use the
                    // current culture, so the export's date format must be readable in the
                    // machine's culture or the row fails into the catch.
                    buchung_Neu.BELEGDATUM = Trennzeichen[8].Replace("\"", "");
                    buchung_Neu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung_Neu.BELEGDATUM), faktoren);

                    // The voucher date also serves as posting day, and calendar year and month are
                    // derived from it.
                    buchung_Neu.BUCHUNGSDATUMTAG = buchung_Neu.BELEGDATUM;
                    buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                    // WjMonat is the calendar month of the date exactly as it stands.
                    buchung_Neu.WjMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month;

                    // Column 1 is the voucher number and column 7 the text, with any ';' removed
                    // from the text.
                    buchung_Neu.BELEGNR = Trennzeichen[1].Replace("\"", "");
                    buchung_Neu.BUCHUNGSTEXT = Trennzeichen[7].Replace("\"", "").Replace(";", "");

                    // Column 2 is the signed amount; rows with 0 are dropped right after.
                    buchung_Neu.BETRAG = Convert.ToDouble(Trennzeichen[2].Replace("\"", ""), culture);

                    if (buchung_Neu.BETRAG == 0)
                        continue;


                    // The sign picks the side: -150.25 goes to BetragHaben as -150.25, keeping its
                    // sign, and 150.25 to BetragSoll; BETRAG itself stays signed.
                    if (buchung_Neu.BETRAG < 0)
                        buchung_Neu.BetragHaben = buchung_Neu.BETRAG;
                    else
                        buchung_Neu.BetragSoll = buchung_Neu.BETRAG;

                    // Column 32 loses its quotes and every "0." sequence; column 31 only loses its
                    // quotes.
                    buchung_Neu.BU_FREIESFELD1 = Trennzeichen[32].Replace("\"", "").Replace("0.","");
                    buchung_Neu.BU_FREIESFELD2 = Trennzeichen[31].Replace("\"", "");

                    // Classifies by the scaled old account, not by KONTO: e.g. AltKonto 12345 with
                    // multiplier 10 gives 123450, which is "D" inside the debtor range (inclusive
                    // bounds), else "K" inside the creditor range, else "S"; the debtor range is
                    // tested first.
                    if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        buchung_Neu.TypKonto = "D";
                    else if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren && Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                        buchung_Neu.TypKonto = "K";
                    else
                        buchung_Neu.TypKonto = "S";

                    // Called with the constant contra account and the signed amount, before the
                    // posting is added.
                    buchung_Neu.KontenblattGegenkonto(Convert.ToInt64(buchung_Neu.GEGENKONTO), buchung_Neu.BETRAG, faktoren);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);

                    // The reversal copy is added right after its original, so the two sit next to
                    // each other in ListeBuchung.
                    if (Vorgangsart == "90" && KennzeichenBSPaar == "2")
                        Umkehrbuchung(buchung_Neu, thirdPartyProvidersImport);

                }
                catch (Exception ex)
                {
                    // A non-OK answer breaks out of the loop; since nothing follows the loop, that
                    // ends the method.
                    if (buchung_Neu.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        break;
                }
            }
        }

        /// <summary>
        /// Creates a second posting through the Buchung copy constructor, negates only BETRAG, e.g.
        /// 150.25 becomes -150.25, and appends it; BetragSoll, BetragHaben and every other field
        /// are left as the copy constructor sets them.
        /// </summary>
        private void Umkehrbuchung(Common.Parameter.Buchung buchungNeu, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Common.Parameter.Buchung buchung = new Common.Parameter.Buchung(buchungNeu);

            buchung.BETRAG = buchung.BETRAG * (-1);
            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
        }



        #endregion

        #region Buchungen auf Grundlage der Saldenlisten

        /// <summary>
        /// Replaces single transactions with up to three summary postings per ledger balance row:
        /// the opening value from column 7, the debit movement from column 8 and the credit
        /// movement from column 9, each skipped when zero. The first Buchung only resolves the
        /// account; each posting then gets a fresh object filled from the saved AltKonto, Konto and
        /// Ukonto.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(List<String> listeOriginalSaldenlisteSachkonten, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

            for (int x = 0; x < listeOriginalSaldenlisteSachkonten.Count; x++)
            {
                Common.Parameter.Saldo saldo_import = new Common.Parameter.Saldo();
                Common.Parameter.Buchung buchung_Neu = new Common.Parameter.Buchung();
                Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                // BuchungsKreis stays 0 for every posting built here.
                int BuchungsKreis = 0;
                string AltKonto = string.Empty;
                string Konto = string.Empty;
                string Ukonto = string.Empty;

                string[] Trennzeichen;

                try
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteSachkonten[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteSachkonten[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    // Column 1 is the old ledger number; numeric values lose leading zeros before
                    // the skip check.
                    buchung_Neu.AltKonto = Trennzeichen[1].Replace("\"", string.Empty);
                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        buchung_Neu.AltKonto = Convert.ToString(Convert.ToDouble(buchung_Neu.AltKonto));

                    bool skipKonto = false;

                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung_Neu.AltKonto).ToString());
                    else
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung_Neu.AltKonto);

                    if (skipKonto)
                        continue;

                    // Sets KONTO, may fill UKONTO_KONTO and may flag Abgelehnt; these values are
                    // saved below because buchung_Neu is replaced by a new object for each
                    // posting.
                    buchung_Neu.KONTO = buchung_Neu.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, stamm_Unterkonten).ToString();

                    if (buchung_Neu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung_Neu);
                        continue;
                    }


                    AltKonto = buchung_Neu.AltKonto;
                    Konto = buchung_Neu.KONTO;
                    Ukonto = buchung_Neu.UKONTO_KONTO;

                    // Balances of the three Neu_Skr_Sv accounts produce no postings, because those
                    // numbers serve as contra accounts for the opening entries built here.
                    if (buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        continue;

                    // Parsed before the zero test, so non-numeric text in column 7, such as a
                    // header label, throws into the catch and the row yields no postings.
                    saldo_import.EbSaldo = Convert.ToDouble(Trennzeichen[7].Replace("\"", ""), culture);

                    if (saldo_import.EbSaldo != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "7";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;



                        // The contra account follows the scaled old number: with
                        // Multiplikator_Sachkonten 1 and AltKonto 1200, a Neu_Skr_Bis_Sachkonten
                        // of at least 1200 picks Neu_Skr_Sv_Sach; otherwise the person-account
                        // multiplier decides between the debtor contra account and, for everything
                        // else, the creditor one. AltKonto must be an integer string here, or
                        // Convert.ToInt64 throws.
                        if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        else if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        else
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                        buchung_Neu.BETRAG = saldo_import.EbSaldo;

                        // Opening entries always land in fiscal month 1; BuchungsMonat turns that
                        // into the posting day, and the voucher number is KONTO, '_' and the
                        // month, e.g. "1200_1".
                        buchung_Neu.WjMonat = 1;
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }

                    // The debit movement of the year is posted as one sum against the clearing
                    // account; its month comes from Saldo_LetzterMonat_WjMonat, fed with the
                    // WjMonat of the fresh Buchung.
                    saldo_import.JvkzSoll = Convert.ToDouble(Trennzeichen[8].Replace("\"", ""), culture);

                    if (saldo_import.JvkzSoll != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "4";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung_Neu.BETRAG = saldo_import.JvkzSoll;

                        buchung_Neu.WjMonat = saldo_import.Saldo_LetzterMonat_WjMonat(buchung_Neu.WjMonat, faktoren);
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }

                    // The credit movement in column 9 is turned around in sign before posting,
                    // e.g. 80 becomes -80, and dated like the debit movement.
                    saldo_import.JvkZHaben = Convert.ToDouble(Trennzeichen[9].Replace("\"", ""), culture);

                    if (saldo_import.JvkZHaben != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "4";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung_Neu.BETRAG = saldo_import.JvkZHaben * -1; // Jvk soll kleiner null sind werden Haben

                        buchung_Neu.WjMonat = saldo_import.Saldo_LetzterMonat_WjMonat(buchung_Neu.WjMonat, faktoren);
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }
                }
                catch (Exception ex)
                {
                    // The last assigned buchung_Neu reports the error; a non-OK answer ends the
                    // loop and with it the method.
                    if (buchung_Neu.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        break;
                }

            }

        }

        /// <summary>
        /// Same three-posting scheme as for ledger accounts, but on the receivable balance list,
        /// whose columns 3, 4 and 5 hold the opening value and the two movements, and with the
        /// person-account variant of the account lookup.
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(List<String> listeOriginalSaldenlisteDebitoren, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

            for (int x = 0; x < listeOriginalSaldenlisteDebitoren.Count; x++)
            {
                Common.Parameter.Saldo saldo_import = new Common.Parameter.Saldo();
                Common.Parameter.Buchung buchung_Neu = new Common.Parameter.Buchung();
                Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                int BuchungsKreis = 0;
                string AltKonto = string.Empty;
                string Konto = string.Empty;
                string Ukonto = string.Empty;

                string[] Trennzeichen;

                try
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteDebitoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteDebitoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {

                    buchung_Neu.AltKonto = Trennzeichen[1].Replace("\"", string.Empty);
                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        buchung_Neu.AltKonto = Convert.ToString(Convert.ToDouble(buchung_Neu.AltKonto));

                    bool skipKonto = false;

                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung_Neu.AltKonto).ToString());
                    else
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung_Neu.AltKonto);

                    if (skipKonto)
                        continue;

                    // Person-account lookup; it sets KONTO and UKONTO_KONTO and may flag
                    // Abgelehnt, exactly as the ledger variant does.
                    buchung_Neu.KONTO = buchung_Neu.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, stamm_Unterkonten).ToString();

                    if (buchung_Neu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung_Neu);
                        continue;
                    }

                    AltKonto = buchung_Neu.AltKonto;
                    Konto = buchung_Neu.KONTO;
                    Ukonto = buchung_Neu.UKONTO_KONTO;

                    if (buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        continue;

                    // Column 3 holds the opening value in this list, not column 7 as in the ledger
                    // list.
                    saldo_import.EbSaldo = Convert.ToDouble(Trennzeichen[3].Replace("\"", ""), culture);

                    if (saldo_import.EbSaldo != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "7";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        // The contra account is chosen by number ranges alone, in the same order
                        // as for ledger accounts, not by which list the row came from.
                        if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        else if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        else
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                        buchung_Neu.BETRAG = saldo_import.EbSaldo;

                        buchung_Neu.WjMonat = 1;
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }


                    // Columns 4 and 5 carry the debit and credit movements; both are posted
                    // against the clearing account.
                    saldo_import.JvkzSoll = Convert.ToDouble(Trennzeichen[4].Replace("\"", ""), culture);

                    if (saldo_import.JvkzSoll != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "4";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung_Neu.BETRAG = saldo_import.JvkzSoll;

                        buchung_Neu.WjMonat = saldo_import.Saldo_LetzterMonat_WjMonat(buchung_Neu.WjMonat, faktoren);
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }

                    saldo_import.JvkZHaben = Convert.ToDouble(Trennzeichen[5].Replace("\"", ""), culture);

                    if (saldo_import.JvkZHaben != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "4";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung_Neu.BETRAG = saldo_import.JvkZHaben * -1; // Jvk soll kleiner null sind werden Haben

                        buchung_Neu.WjMonat = saldo_import.Saldo_LetzterMonat_WjMonat(buchung_Neu.WjMonat, faktoren);
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }
                }
                catch (Exception ex)
                {
                    if (buchung_Neu.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        break;
                }

            }

        }

        /// <summary>
        /// Mirror of the debtor variant for the payable balance list: the same columns 3 to 5, the
        /// same lookup and the same contra-account rules.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(List<String> listeOriginalSaldenlisteKreditoren, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

            for (int x = 0; x < listeOriginalSaldenlisteKreditoren.Count; x++)
            {
                Common.Parameter.Saldo saldo_import = new Common.Parameter.Saldo();
                Common.Parameter.Buchung buchung_Neu = new Common.Parameter.Buchung();
                Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                int BuchungsKreis = 0;
                string AltKonto = string.Empty;
                string Konto = string.Empty;
                string Ukonto = string.Empty;

                string[] Trennzeichen;

                try
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception ex)
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[x]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                    Trennzeichen = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {

                    buchung_Neu.AltKonto = Trennzeichen[1].Replace("\"", string.Empty);
                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        buchung_Neu.AltKonto = Convert.ToString(Convert.ToDouble(buchung_Neu.AltKonto));

                    bool skipKonto = false;

                    if (double.TryParse(buchung_Neu.AltKonto, out _))
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung_Neu.AltKonto).ToString());
                    else
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung_Neu.AltKonto);

                    if (skipKonto)
                        continue;

                    // Same person-account lookup as for debtors; creditors are only told apart
                    // later by the number ranges.
                    buchung_Neu.KONTO = buchung_Neu.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, stamm_Unterkonten).ToString();

                    if (buchung_Neu.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung_Neu);
                        continue;
                    }

                    AltKonto = buchung_Neu.AltKonto;
                    Konto = buchung_Neu.KONTO;
                    Ukonto = buchung_Neu.UKONTO_KONTO;

                    if (buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || buchung_Neu.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        continue;

                    // Opening value from column 3, parsed with en-US rules before the zero test.
                    saldo_import.EbSaldo = Convert.ToDouble(Trennzeichen[3].Replace("\"", ""), culture);

                    if (saldo_import.EbSaldo != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "7";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        else if (Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung_Neu.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        else
                            buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                        buchung_Neu.BETRAG = saldo_import.EbSaldo;

                        buchung_Neu.WjMonat = 1;
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }

                    // Debit movement from column 4; only non-zero values become a posting.
                    saldo_import.JvkzSoll = Convert.ToDouble(Trennzeichen[4].Replace("\"", ""), culture);

                    if (saldo_import.JvkzSoll != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "4";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung_Neu.BETRAG = saldo_import.JvkzSoll;

                        buchung_Neu.WjMonat = saldo_import.Saldo_LetzterMonat_WjMonat(buchung_Neu.WjMonat, faktoren);
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }

                    // Credit movement from column 5, posted with inverted sign like in the other
                    // two variants.
                    saldo_import.JvkZHaben = Convert.ToDouble(Trennzeichen[5].Replace("\"", ""), culture);

                    if (saldo_import.JvkZHaben != 0)
                    {
                        buchung_Neu = new Common.Parameter.Buchung();
                        stamm_Unterkonten = new Common.Parameter.Unterkonto();

                        buchung_Neu.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_Neu.BUCHUNGSKREIS = BuchungsKreis;
                        buchung_Neu.BUCHUNGSSL = "4";
                        buchung_Neu.AltKonto = AltKonto;
                        buchung_Neu.KONTO = Konto;
                        buchung_Neu.UKONTO_KONTO = Ukonto;

                        buchung_Neu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung_Neu.BETRAG = saldo_import.JvkZHaben * -1; // Jvk soll kleiner null sind werden Haben

                        buchung_Neu.WjMonat = saldo_import.Saldo_LetzterMonat_WjMonat(buchung_Neu.WjMonat, faktoren);
                        buchung_Neu.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung_Neu.WjMonat)).ToShortDateString();
                        buchung_Neu.KaldenderJahrMonat = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung_Neu.KaldenderJahrJahr = DateTime.Parse(buchung_Neu.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_Neu.BELEGDATUM = buchung_Neu.BUCHUNGSDATUMTAG;
                        buchung_Neu.BELEGNR = buchung_Neu.KONTO + "_" + buchung_Neu.WjMonat.ToString();
                        buchung_Neu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung_Neu);
                    }

                }
                catch (Exception ex)
                {
                    if (buchung_Neu.ErrorResult(ex, x).ToString() == "OK")
                        continue;
                    else
                        break;
                }

            }

        }



        #endregion

        #region Saldenlisten

        /// <summary>
        /// Builds one Saldo per ledger balance row holding the opening value, both movements, the
        /// year movement and the closing balance, dated Wj_Ende with the clearing account as
        /// Gegenkonto, then sorts the shared list numerically.
        /// </summary>
        private void SaldenlisteSachkonten(List<String> listeOriginalSaldenlisteSachkonten, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            {
                // The extra braces only form a block and change nothing at run time.
                StringReader stringReader;
                CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

                for (int x = 0; x < listeOriginalSaldenlisteSachkonten.Count; x++)
                {
                    Common.Parameter.Saldo saldo_import = new Common.Parameter.Saldo();

                    Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                    string[] Trennzeichen;

                    try
                    {
                        stringReader = new StringReader(listeOriginalSaldenlisteSachkonten[x]);
                        TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                        Trennzeichen = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception ex)
                    {
                        stringReader = new StringReader(listeOriginalSaldenlisteSachkonten[x]);
                        TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                        Trennzeichen = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    try
                    {
                        saldo_import.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo_import.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo_import.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                        // Unlike the posting converters, column 1 goes straight through
                        // Convert.ToInt64, so any non-integer account number, such as a header
                        // label, throws into the row catch.
                        saldo_import.AltKonto = Convert.ToInt64(Trennzeichen[1].Replace("\"", "")).ToString();
                        saldo_import.BEZEICHNUNG = Trennzeichen[2].Replace("\"", "");

                        saldo_import.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldo_import.AltKonto, faktoren.KrWechselAktiv);

                        // Only the part before a '.' is kept as KONTO; the sub part plays no role
                        // for balances.
                        string [] Sach_Unterkonto = saldo_import.KONTO.Split(new char[] { '.' });

                        if (Sach_Unterkonto.Length > 1)
                            saldo_import.KONTO = Sach_Unterkonto[0];

                        saldo_import.TypKonto = "S";
                        // Receives the numeric KONTO together with the old number; KONTO must be
                        // an integer string at this point or Convert.ToInt64 throws.
                        saldo_import.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo_import.KONTO), saldo_import.AltKonto, faktoren);

                        // A positive opening value is stored negated as EbHaben, anything else,
                        // zero included, unchanged as EbSoll: 200 gives EbHaben -200, -50 gives
                        // EbSoll -50.
                        saldo_import.EbSaldo = Convert.ToDouble(Trennzeichen[7].Replace("\"", ""), culture);

                        //Abfrage, ob Positiv oder Negativ
                        if (0 < saldo_import.EbSaldo)
                            saldo_import.EbHaben = saldo_import.EbSaldo * -1;
                        else
                            saldo_import.EbSoll = saldo_import.EbSaldo;

                        saldo_import.JvkzSoll = Convert.ToDouble(Trennzeichen[8].Replace("\"", ""), culture);
                        saldo_import.JvkZHaben = Convert.ToDouble(Trennzeichen[9].Replace("\"", ""), culture);

                        // SaldoLetzterMonat receives the same two movement values that were just
                        // stored.
                        saldo_import.SaldoLetzterMonat(Convert.ToDouble(Trennzeichen[8].Replace("\"", ""), culture), Convert.ToDouble(Trennzeichen[9].Replace("\"", ""), culture), faktoren);

                        // Both results are rounded to 2 places, e.g. EbSaldo 100, JvkzSoll 50.004
                        // and JvkZHaben 20 give JahrBewegung 30 and EndSaldo 130; EndSaldo uses
                        // the signed EbSaldo, not EbSoll or EbHaben.
                        saldo_import.JahrBewegung = Math.Round(saldo_import.JvkzSoll - saldo_import.JvkZHaben, 2);
                        saldo_import.EndSaldo = Math.Round(saldo_import.EbSaldo + saldo_import.JvkzSoll - saldo_import.JvkZHaben, 2);

                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo_import);

                    }
                    catch (Exception ex)
                    {
                        // "OK" skips the row; any other answer returns and leaves the list
                        // unsorted.
                        if (saldo_import.ErrorResult(ex, x).ToString() == "OK")
                            continue;
                        else
                            return;

                    }
                }

                try
                {
                    // A non-numeric KONTO aborts the sort and is reported in a message box; the
                    // list then keeps insertion order.
                    thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                }
                catch (Exception ex)
                {
                    MsgBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
                }

            }
        }

        /// <summary>
        /// Same as the ledger balance version, but on the receivable list with columns 3 to 5, type
        /// "D" and the person-account converter; AltKonto is kept as text, so only KONTO has to be
        /// numeric here.
        /// </summary>
        private void SaldenlisteDebitoren(List<String> listeOriginalSaldenlisteDebitoren, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            {
                StringReader stringReader;
                CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

                for (int x = 0; x < listeOriginalSaldenlisteDebitoren.Count; x++)
                {
                    Common.Parameter.Saldo saldo_import = new Common.Parameter.Saldo();

                    Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                    string[] Trennzeichen;

                    try
                    {
                        stringReader = new StringReader(listeOriginalSaldenlisteDebitoren[x]);
                        TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                        Trennzeichen = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception ex)
                    {
                        stringReader = new StringReader(listeOriginalSaldenlisteDebitoren[x]);
                        TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                        Trennzeichen = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    try
                    {
                        saldo_import.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo_import.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo_import.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                        saldo_import.AltKonto = Trennzeichen[1].Replace("\"", "");
                        saldo_import.BEZEICHNUNG = Trennzeichen[2].Replace("\"", "");

                        // Maps the old number without the multiplier or range test used for the
                        // debtor master data.
                        saldo_import.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo_import.AltKonto, faktoren.KrWechselAktiv);

                        string[] Sach_Unterkonto = saldo_import.KONTO.Split(new char[] { '.' });

                        if (Sach_Unterkonto.Length > 1)
                            saldo_import.KONTO = Sach_Unterkonto[0];

                        saldo_import.TypKonto = "D";
                        // KONTO must be an integer string here, or Convert.ToInt64 throws into the
                        // row catch.
                        saldo_import.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo_import.KONTO), saldo_import.AltKonto, faktoren);

                        // Same sign rule as for ledger balances: positive opening values become
                        // negated EbHaben, the rest EbSoll.
                        saldo_import.EbSaldo = Convert.ToDouble(Trennzeichen[3].Replace("\"", ""), culture);

                        //Abfrage, ob Positiv oder Negativ
                        if (0 < saldo_import.EbSaldo)
                            saldo_import.EbHaben = saldo_import.EbSaldo * -1;
                        else
                            saldo_import.EbSoll = saldo_import.EbSaldo;

                        saldo_import.JvkzSoll = Convert.ToDouble(Trennzeichen[4].Replace("\"", ""), culture);
                        saldo_import.JvkZHaben = Convert.ToDouble(Trennzeichen[5].Replace("\"", ""), culture);

                        saldo_import.SaldoLetzterMonat(Convert.ToDouble(Trennzeichen[4].Replace("\"", ""), culture), Convert.ToDouble(Trennzeichen[5].Replace("\"", ""), culture), faktoren);

                        // Same two-decimal rounding as for ledger balances, based on the signed
                        // EbSaldo.
                        saldo_import.JahrBewegung = Math.Round(saldo_import.JvkzSoll - saldo_import.JvkZHaben, 2);
                        saldo_import.EndSaldo = Math.Round(saldo_import.EbSaldo + saldo_import.JvkzSoll - saldo_import.JvkZHaben, 2);

                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo_import);

                    }
                    catch (Exception ex)
                    {
                        if (saldo_import.ErrorResult(ex, x).ToString() == "OK")
                            continue;
                        else
                            return;
                    }


                }

                try
                {
                    // Numeric sort of the shared debtor balance list, reported in a message box on
                    // failure.
                    thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                }
                catch (Exception ex)
                {
                    MsgBox.Show(ex.Message, "Hinweis Sortieren Debitoren");
                }

            }
        }

        /// <summary>
        /// Mirror of SaldenlisteDebitoren for the payable list: the same columns 3 to 5, type "K"
        /// and ListeSaldenKreditoren as target.
        /// </summary>
        private void SaldenlisteKreditoren(List<String> listeOriginalSaldenlisteKreditoren, Common.Parameter.Faktoren faktoren,
            Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            {
                StringReader stringReader;
                CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

                for (int x = 0; x < listeOriginalSaldenlisteKreditoren.Count; x++)
                {
                    Common.Parameter.Saldo saldo_import = new Common.Parameter.Saldo();

                    Common.Parameter.Unterkonto stamm_Unterkonten = new Common.Parameter.Unterkonto();

                    string[] Trennzeichen;

                    try
                    {
                        stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[x]);
                        TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = true; };
                        Trennzeichen = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception ex)
                    {
                        stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[x]);
                        TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader); { parser.Delimiters = new string[] { ";" }; parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited; parser.HasFieldsEnclosedInQuotes = false; };
                        Trennzeichen = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    try
                    {
                        saldo_import.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo_import.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo_import.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                        saldo_import.AltKonto = Trennzeichen[1].Replace("\"", "");
                        saldo_import.BEZEICHNUNG = Trennzeichen[2].Replace("\"", "");

                        // Same person-account converter as for debtors; only TypKonto and the
                        // target list differ.
                        saldo_import.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo_import.AltKonto, faktoren.KrWechselAktiv);

                        string[] Sach_Unterkonto = saldo_import.KONTO.Split(new char[] { '.' });

                        if (Sach_Unterkonto.Length > 1)
                            saldo_import.KONTO = Sach_Unterkonto[0];

                        saldo_import.TypKonto = "K";
                        saldo_import.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo_import.KONTO), saldo_import.AltKonto, faktoren);

                        // The opening value is split into EbHaben or EbSoll by the same sign rule
                        // as above.
                        saldo_import.EbSaldo = Convert.ToDouble(Trennzeichen[3].Replace("\"", ""), culture);

                        //Abfrage, ob Positiv oder Negativ
                        if (0 < saldo_import.EbSaldo)
                            saldo_import.EbHaben = saldo_import.EbSaldo * -1;
                        else
                            saldo_import.EbSoll = saldo_import.EbSaldo;

                        saldo_import.JvkzSoll = Convert.ToDouble(Trennzeichen[4].Replace("\"", ""), culture);
                        saldo_import.JvkZHaben = Convert.ToDouble(Trennzeichen[5].Replace("\"", ""), culture);

                        saldo_import.SaldoLetzterMonat(Convert.ToDouble(Trennzeichen[4].Replace("\"", ""), culture), Convert.ToDouble(Trennzeichen[5].Replace("\"", ""), culture), faktoren);

                        saldo_import.JahrBewegung = Math.Round(saldo_import.JvkzSoll - saldo_import.JvkZHaben, 2);
                        // The closing balance is the signed opening value plus the net movement,
                        // rounded to 2 places.
                        saldo_import.EndSaldo = Math.Round(saldo_import.EbSaldo + saldo_import.JvkzSoll - saldo_import.JvkZHaben, 2);

                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo_import);

                    }
                    catch (Exception ex)
                    {
                        if (saldo_import.ErrorResult(ex, x).ToString() == "OK")
                            continue;
                        else
                            return;
                    }


                }

                try
                {
                    // Numeric sort of the shared creditor balance list; a non-numeric KONTO leaves
                    // it unsorted and shows a message box.
                    thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                }
                catch (Exception ex)
                {
                    MsgBox.Show(ex.Message, "Hinweis Sortieren Kreditoren");
                }
            }
        }

        #endregion

        #endregion Finance

    }
}
