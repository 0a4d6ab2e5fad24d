/*
 * Recognizes a Sage export folder and reads one client master record from it. CanConvert checks a
 * list of paths for five required export files, and SetControls matches a provider name against
 * the two names from EmbeddedProvider. The fixed-value properties tell the caller which options
 * apply to this provider. MandantenstammAusWirtschaftsjahr is the main entry: it runs either the
 * manual check or AufteilungWirtschaftsJahre, which can split several years' journals into new
 * folders and reports back only through the record's Result flag. If Result stays true, it fills a
 * single Mandantenstamm from index.xml, the general ledger account list, the field-format file and
 * an optional dtb_mandant2.csv. GetBuchungen keeps the parsed rows in the listeBuchungen field
 * after its first call.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{ 
    using System; 
    using System.Collections.Generic;
    using System.IO;
    using System.Linq; 
    using System.Windows.Forms;
    using System.Xml; 

    using TelroVo.Toolbox.Common.Ausgabe; 
    using TelroVo.Toolbox.Common.Parameter;
     
    /// <summary>Provider for Sage New Classic exports.</summary> 
    /// <remarks>Inherited from an interface.</remarks> 
    internal partial class SageNewClassic : IThirdPartyProvider 
    {
        #region Properties 
        /// <summary>
        /// Preprocessing types.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }

        public bool Automatically { get; set; }
 
        /// <summary>
        /// Edited Checkbox and Update District Management. 
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }
        #endregion
        #region Properties('Controlling_Verwaltung', 'Steuerschluessel_Verwaltung') 
        
        /// <summary>
        ///Controlling Management
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
  
        ///<summary>
        /// Editing Tax Key Management
        /// </summary>
        /// <remarks>CheckBox is never checked.</remarks>
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        #endregion
        #region Properties('chkAnlagenbuchhaltung', 'chkBuchungen', 'chkDebitoren', 'chkFinanzbuchhaltung', 'chkKreditoren','chkMandant','chkOpListen','chkSachkonten', 'chkSaldenListen') 
        /// <summary> 
        /// Editing Fixed Assets.
        /// </summary>
        /// <remarks>CheckBox is never active.</remarks>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
 
        /// <summary> 
        /// Editing Fixed Assets.
        /// </summary>
        /// <remarks>CheckBox is never checked.</remarks>
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
 
        /// <summary>
        /// Editing Postings.
        /// </summary>
        /// <remarks>
        /// CheckBox is always active.
        /// </remarks>
        public bool chk_Buchungen_Enabled { get { return true; } } 

        /// <summary> 
        /// Work through Postings.
        /// </summary>
        /// <remarks>
        /// CheckBox is always checked.
        /// </remarks>
        public bool chk_Buchungen_Checked { get { return true; } } 

        /// <summary> 
        /// CheckBox Debtors checkbox is always active.
        /// </summary> 
        public bool chk_Debitoren_Enabled { get { return true; } }
 
        /// <summary> 
        /// Work on debtors.
        /// </summary> 
        public bool chk_Debitoren_Checked { get { return true; } }

        /// <summary>
        /// Work on Financial Accounting. 
        /// </summary>
        /// <remarks>CheckBox is always enabled.</remarks> 
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } } 
  
        /// <summary> 
        /// Work on financial accounting.
        /// </summary> 
        /// <remarks>CheckBox is always checked.</remarks>
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
  
        /// <summary> 
        /// Edit Creditor checkbox.
        /// </summary> 
        /// <remarks>Checkbox is always enabled.</remarks>
        public bool chk_Kreditoren_Enabled { get { return true; } }
 
        /// <summary> 
        /// Editing Creditors.
        /// </summary>
        /// <remarks>
        /// Check Box is always checked.
        /// </remarks> 
        public bool chk_Kreditoren_Checked { get { return true; } }
 
        /// <summary> 
        /// Edit Client.
        /// </summary> 
        /// <remarks>
        /// Checkbox is never enabled.
        /// </remarks>
        public bool chk_Mandant_Enabled { get { return false; } }
  
        /// <summary>
        /// Processing Client Information. 
        /// </summary> 
        /// <remarks>Checkbox is always checked.</remarks>
        public bool chk_Mandant_Checked { get { return true; } }
 
        /// <summary>
        /// Work through open item lists.
        /// </summary> 
        /// <remarks>
        /// Checkbox is always enabled.
        /// </remarks> 
        public bool chk_OpListen_Enabled { get { return true; } }
 
        /// <summary> 
        /// Work through open item lists.
        /// </summary> 
        /// <remarks>Checkbox is always checked.</remarks>
        public bool chk_OpListen_Checked { get { return true; } }
 
        /// <summary> 
        /// Work on general ledger accounts.
        /// </summary> 
        /// <remarks>
        /// The CheckBox is always active.
        /// </remarks>
        public bool chk_Sachkonten_Enabled { get { return true; } } 
  
        /// <summary>
        /// Work on general ledger accounts.
        /// </summary> 
        /// <remarks>The CheckBox is always checked.</remarks> 
        public bool chk_Sachkonten_Checked { get { return true; } }
 
        /// <summary> 
        /// Work on balance lists.
        /// </summary>
        /// <remarks>
        /// The CheckBox is always active.
        /// </remarks>
        public bool chk_SaldenListen_Enabled { get { return true; } } 
 
        /// <summary> 
        /// Work on balance lists.
        /// </summary> 
        /// <remarks>CheckBox is always checked.</remarks>
        public bool chk_SaldenListen_Checked { get { return true; } }
        #endregion
        #region Properties('Dokumente_Aufbereiten', 'FreieFelder', 'skipKonten_Standard', 'Praefix_Freischalten') 
 
        /// <summary> 
        /// To work on documents.
        /// </summary> 
        /// <remarks>
        /// The CheckBox is never active.
        /// </remarks>
        public bool Dokumente_Aufbereiten { get { return false; } }
 
        /// <summary>
        /// Free fields.
        /// </summary>
        /// <remarks>The CheckBox is never checked.</remarks>
        public bool FreieFelder { get { return false; } } 
 
        /// <summary> 
        /// CheckBox: skip standard accounts.
        /// </summary> 
        /// <remarks>CheckBox is never checked.</remarks>
        public bool skipKonten_Standard { get { return false; } }

        /// <summary>
        /// Edited checkbox; Prefix unlock. 
        /// </summary>
        public bool Praefix_Freischalten { get { return true; } }
        #endregion
        #region Properties('praefix_Chk_Ersetzen_Checked', 'praefix_Chk_Voranstellen_Checked', 'praefix_Chk_Ersetzen', 'praefix_Chk_Voranstellen', 'praefix_Txt_Debitoren','praefix_Txt_Kreditoren', 'praefix_Txt_Sachkonten')
        /// <summary> 
        /// Edited checkbox: prefix replacement. 
        /// </summary>
        /// <remarks> 
        /// Check box is never checked.
        /// </remarks>
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        /// <summary>
        /// Edit checkbox: prefix prepending. 
        /// </summary>
        /// <remarks>Checkbox is never checked.</remarks> 
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
 
        /// <summary> 
        /// Edit checkbox: prefix replacement.
        /// </summary> 
        /// <remarks>Checkbox is never enbaled.</remarks>
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
 
        /// <summary> 
        /// Edit checkbox: prefix prepending.
        /// </summary>
        /// <remarks>
        /// The CheckBox is always active.
        /// </remarks>
        public bool Praefix_Chk_Voranstellen_Enabled { get { return true; } } 
 
        /// <summary> 
        /// Edited edit field debtors.
        /// </summary> 
        /// <remarks>Entry is always written to the white edit field.</remarks>
        public int Praefix_Txt_Debitoren_Value { get { return 1; } }
 
        /// <summary> 
        /// Edited edit field Creditors.
        /// </summary> 
        /// <remarks>The entry is always in the white edit field.</remarks>
        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }
        #endregion
        #region Properties('NameDerKlasse') 
        public string NameDerKlasse
        {
            // Gives the runtime type name. MandantenstammAusWirtschaftsjahr keeps only the text
            // after its last dot as the provider name, so with the default ToString the full name
            // ending in ThirdPartyProviders.SageNewClassic yields SageNewClassic.
            get { return ToString(); }
        }
        #endregion
        #region Methods('CanConvert',KonvertierungWirtschaftsjahre.EmbeddedProvider',KonvertierungWirtschaftsjahre.SetControls',GetBuchungen',MandantenstammAusWirtschaftsjahr',AufteilungWirtschaftsJahre')  
        /// <summary>
        /// Returns true only when the given paths together contain all five export files. Path
        /// order does not matter, and one path may satisfy several checks. Only the lowercased file
        /// name is tested, so folders are ignored and letter case may differ freely. An empty
        /// sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos) 
        {
            string pathCsvMandantFeldFormate = "mandantfeldformate.csv"; 
            string pathBuchungsJournal = "buchungsjournal.csv";
            // The leading underscore is part of the pattern: x_sachkonten.csv matches, but a bare
            // sachkonten.csv does not. The name periodenumsaetzesachkonten.csv is not taken for it
            // either, because it has no underscore before sachkonten.
            string pathCsvSachkonten = "_sachkonten.csv";
            string pathCsvPeriodenUmsaetzeSachKonten = "periodenumsaetzesachkonten.csv";
            // Unlike the other four names, index.xml must equal the whole lowercased file name, so
            // old_index.xml does not count.
            string pathIndexXML = "index.xml"; 

            bool resultPathCsvMandantFeldFormate = false;
            bool resultPathBuchungsJournal = false;
            bool resultPathCsvSachkonten = false;
            bool resultPathCsvPeriodenUmsaetzeSachKonten = false;
            bool resultPathIndexXML = false;

            // Each flag only ever changes from false to true, so a later path never undoes an
            // earlier match.
            foreach (string pfade in FremdanbieterInfos)
            {
                FileInfo fsPfade = new FileInfo(pfade);
                // This is a substring test: Firma_MandantFeldFormate.csv lowercases to
                // firma_mandantfeldformate.csv and matches.
                if (fsPfade.Name.ToLower().Contains(pathCsvMandantFeldFormate)) { resultPathCsvMandantFeldFormate = true; } 
                if (fsPfade.Name.ToLower().Contains(pathBuchungsJournal)) { resultPathBuchungsJournal = true; }
                if (fsPfade.Name.ToLower().Contains(pathCsvSachkonten)) { resultPathCsvSachkonten = true; } 
                if (fsPfade.Name.ToLower().Contains(pathCsvPeriodenUmsaetzeSachKonten)) { resultPathCsvPeriodenUmsaetzeSachKonten = true; } 
                if (fsPfade.Name.ToLower().Equals(pathIndexXML)) { resultPathIndexXML = true; } 
            }
            return resultPathCsvMandantFeldFormate && resultPathBuchungsJournal && resultPathCsvSachkonten 
                   && resultPathCsvPeriodenUmsaetzeSachKonten && resultPathIndexXML;
        }

        /// <summary>
        /// Embedded Provider.
        /// </summary> 
        /// <returns>A Generic list.</returns>
        public List<string> EmbeddedProvider()
        { 
            // These are the two provider names this class answers for; SetControls compares
            // against exactly these strings.
            return new List<string>() { "Sage - Classic Line", "Sage - New Classic" };
        } 

        ///<summary> 
        /// Set Controls
        ///</summary> 
        public bool SetControls(string ProviderName) 
        {
            // The string == operator is ordinal and case-sensitive, so Sage - New Classic matches
            // but sage - new classic or a name with a trailing space does not. A null ProviderName
            // never matches and yields false.
            bool Result = false; 
            var fremdanbieter = EmbeddedProvider();
            foreach (string item in fremdanbieter) 
            {
                if (item == ProviderName)
                { 
                    Result = true;
                    break; 
                } 
            }
            return Result; 
        }
        #endregion
        #region Fields
        /// <summary>
        /// Cache filled by GetBuchungen on its first call and kept for the lifetime of the
        /// instance.
        /// </summary>
        private List<string[]> listeBuchungen;
        #endregion
        #region Methoden

        /// <summary>
        /// Create a list of postings.
        /// </summary> 
        /// <param name="pathVerdichtungskonten">Path.</param> 
        /// <returns>A generic list.</returns>
        private List<string[]> GetBuchungen(string pathVerdichtungskonten) 
        {
            // The file is read only once. A later call with a different path still returns the
            // rows read from the first path, because only the null state of the cache is checked.
            if (this.listeBuchungen == null)
            {
                // Each line is split on semicolons using the class's encoding field, giving one
                // string array per row.
                this.listeBuchungen = Faktoren.PrepareData(pathVerdichtungskonten, new string[] { ";" }, encoding);
            } 
 
            return this.listeBuchungen;
        } 

        /// <summary>
        /// Preprocessing information from the company.
        /// </summary> 
        /// <param name="ProviderName">ProviderName.</param>
        /// <param name="PathZeitraum">Path.</param>
        /// <param name="ErkennungArt">Detection type.</param>
        /// <param name="faktoren">The factors.</param> 
        /// <returns>A list of client master records.</returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren) 
        {
            // Builds the client master record for the selected period folder and always returns a
            // list with exactly one element. The steps run in a fixed order: detection or year
            // split; early returns on failure, on several years or on several field-format files;
            // then client number and name, the SKR value, account lengths and financial year;
            // finally the DLS file. Each reading step has its own catch that discards errors, so a
            // failing step leaves earlier fields in place and the next step still runs.
            Analyse analyse = new Analyse(); 
            FileInfo fsCsv;
            List<Mandantenstamm> mandantenstammEx = new List<Mandantenstamm>();
            // The single record that every path of this method fills and returns.
            Mandantenstamm mandantenstamm = new Mandantenstamm(); 
 
            //Insert Numbers
            if (ErkennungArt == "manuell")
            {
                // The manual check writes into mandantenstamm, and the Result it leaves there is
                // what the test below reads. Any ErkennungArt other than exactly manuell,
                // including null, takes the automatic branch instead.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm); 
            } 
            else
            { 
                // AufteilungWirtschaftsJahre only ever sets Result to false, so this line decides
                // the outcome whenever no split and no ambiguous selection occurs.
                mandantenstamm.Result = true;
                AufteilungWirtschaftsJahre(PathZeitraum, mandantenstamm);
            }
             
            // When the check failed and ErrorResult answers OK, an empty client number is returned
            // at once. For any other answer the code falls through to the end and returns the
            // record as the check left it, without reading any file.
            if (!mandantenstamm.Result)
            { 
                if (analyse.ErrorResult(ProviderName).ToString() == "OK") 
                {
                    mandantenstamm.Mandantennummer = string.Empty; 
                    mandantenstammEx.Add(mandantenstamm);
                    return mandantenstammEx;
                }
            }
            else
            {
                // When the analysis reports several years, the record is returned with an empty
                // number and Result false. A list of the new folders is shown first only when
                // AnzahlDirectorys holds exactly one entry.
                if (analyse.MehrereJahreGefunden) 
                { 
                    if (analyse.AnzahlDirectorys.Count == 1)
                    { 
                        string bef = string.Empty;
                        foreach (var item in analyse.ListNeuesVerzeichnis)
                        {
                            // Builds one line per new folder; two folders A and B give A\r\nB\r\n,
                            // which the message places between blank lines.
                            bef = bef + item + "\r\n";
                        } 

                        MessageBox.Show("Die Jahre wurden im Ordner \r\n\r\n" + bef + "\r\n\r\naufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Information); 
                    } 
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false; 
                    mandantenstammEx.Add(mandantenstamm);
                    return mandantenstammEx;
                } 

                List<string> pathMandantFeldFormate = new List<string>();
                // The search is recursive from PathZeitraum. More than one match ends the method:
                // Error_AnzahlJahre_Result receives the count and the short provider name, and the
                // record is returned with Result false.
                pathMandantFeldFormate = Directory.EnumerateFiles(PathZeitraum, "*mandantfeldformate.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (pathMandantFeldFormate.Count > 1)
                { 
                    var fehler = mandantenstamm.Error_AnzahlJahre_Result(pathMandantFeldFormate.Count, NameDerKlasse.Split('.').Last()); 
                    pathMandantFeldFormate.Clear();
                    mandantenstamm.Mandantennummer = string.Empty; 
                    mandantenstamm.Result = false;
                    mandantenstammEx.Add(mandantenstamm);
                    return mandantenstammEx;
                }

                //Number
                try 
                { 
                    //index.xml
                    foreach (string index in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        // Every index.xml below PathZeitraum is processed, and every DataSupplier
                        // in it writes into the same record. The last supplier read therefore
                        // decides the client number, names and place.
                        fsCsv = new FileInfo(index);
                        string numberRootDirectory = fsCsv.Directory.Name;

                        List<string> lstDataSupplier = new List<string>(); 
                        XmlDocument xdoc = new XmlDocument(); 
                        // With no resolver, Load does not fetch external DTDs or entities
                        // referenced by the file.
                        xdoc.XmlResolver = null;
                        xdoc.Load(fsCsv.FullName);
                        // GetElementsByTagName searches all descendants of the root, not only its
                        // direct children.
                        XmlNodeList lstXdoc = xdoc.DocumentElement.GetElementsByTagName("DataSupplier"); 
                        // Removing every slash turns closing tags into opening ones: <Name>(42)
                        // Muster &amp; Sohn</Name><Location>Ort</Location> becomes <Name>(42)
                        // Muster &amp; Sohn<Name><Location>Ort<Location>. Slashes inside the text
                        // are removed as well.
                        for (int i = 0; i < lstXdoc.Count; i++) { lstDataSupplier.Add(lstXdoc[i].InnerXml.Replace("/", "")); }
                        for (int i = 0; i < lstDataSupplier.Count; i++)
                        {
                            string[] split = { "<Name>", "<Location>", "<Comment>" };
                            // Splitting on the three tags leaves empty pieces between adjacent
                            // tags. Index 0 is empty, 1 is the name text (42) Muster &amp; Sohn, 2
                            // is empty and 3 is the location Ort. If a supplier has no Location,
                            // index 3 is missing and the exception leaves the whole index.xml loop
                            // through the outer catch.
                            var result = lstDataSupplier[i].Split(split, StringSplitOptions.None);
                            // InnerXml leaves "&" escaped as "&amp;", so it is replaced by "und"
                            // before the name is read.
                            var Mandantnummer_Name1 = result[1].Replace("&amp;", "und");
                            var Name2 = result[3];

                            // The client number is the text before the first closing parenthesis,
                            // so (42) Muster und Sohn splits into (42 and the rest.
                            string[] Mandantnummer = result[1].Replace("&amp;", "und").Split(')');
                            try
                            {
                                // Removing the opening parenthesis and parsing as Int64 drops
                                // leading zeros, so (0042) gives 42. A name without a leading
                                // number in parentheses makes Convert throw, and the catch below
                                // blanks the fields.
                                mandantenstamm.Mandantennummer = Convert.ToString(Convert.ToInt64(Mandantnummer[0].Replace("(", string.Empty)));
                                mandantenstamm.Name1 = Mandantnummer_Name1.Replace("(", string.Empty).Replace(")", string.Empty);
                                // Every digit 0 to 9 is removed from the whole name after the
                                // parentheses are removed. So (42) Muster und Sohn becomes Muster
                                // und Sohn with its leading space kept, and digits that belong to
                                // the name itself disappear too.
                                mandantenstamm.Name1 = mandantenstamm.Name1.Replace("0", string.Empty).Replace("1", string.Empty);
                                mandantenstamm.Name1 = mandantenstamm.Name1.Replace("2", string.Empty).Replace("3", string.Empty);
                                mandantenstamm.Name1 = mandantenstamm.Name1.Replace("4", string.Empty).Replace("5", string.Empty);
                                mandantenstamm.Name1 = mandantenstamm.Name1.Replace("6", string.Empty).Replace("7", string.Empty);
                                mandantenstamm.Name1 = mandantenstamm.Name1.Replace("8", string.Empty).Replace("9", string.Empty);
                                 
                                // The short designation is a copy of the cleaned name, and the
                                // place is the Location text.
                                mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                                mandantenstamm.Ort = Name2;
                                // PathOriginalFibu points at the folder of this index.xml; the
                                // financial-year step below may overwrite it.
                                mandantenstamm.PathOriginalFibu = fsCsv.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            } 
                            catch (Exception) 
                            {
                                // Only number, names and place are blanked; PathOriginalFibu and
                                // Provider keep any value set by an earlier supplier.
                                mandantenstamm.Mandantennummer = string.Empty; 
                                mandantenstamm.Name1 = string.Empty;
                                mandantenstamm.Kurzbezeichnung = string.Empty;
                                mandantenstamm.Ort = string.Empty;
                            }
                        }
                    }
                } 
                catch (Exception) 
                {
                } 

                // SKR300
                try
                {
                    List<string> pathSachkonten = new List<string>();
                    List<string> DatensaetzeSachkonto = new List<string>();
                    // Field 1 of the account list is the account name and field 0 the account
                    // number. Every search below starts at row 1, so row 0 is skipped as a header.
                    int feld = 1;  
                    int feld1 = 0; 
                    string Konto_Eröffnungsbilanzkonto = string.Empty;
                    string Konto_Kasse = string.Empty; 
                    string Konto_Körperschaftsteuer = string.Empty;
                    string Konto_postbank = string.Empty;
                    string Konto_EDV_Kosten = string.Empty;
                    string Konto_Saldenvortraege_Sachkonten = string.Empty;
                    string Konto_Umsatzsteuer_Verbindlichkeiten = string.Empty;

                    // Only the first file found is read. With none, the SKR step is skipped and
                    // SkrArt stays unset.
                    pathSachkonten = Directory.EnumerateFiles(PathZeitraum, "*_sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList(); 
                    if (pathSachkonten.Count > 0) 
                    { 
                        DatensaetzeSachkonto = File.ReadAllLines(pathSachkonten[0], encoding).ToList();
                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++) 
                        {
                            // Each search keeps the first row whose account name, with quotes
                            // removed and lowercased, starts with the given text. This variable
                            // holds the account found for forderungen lul, whatever its name
                            // suggests.
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("forderungen lul"))
                            {
                                // The number has quotes and every capital S removed and is parsed
                                // as Int64, so "01000" becomes 1000. A value that does not parse,
                                // or a row without a field 1, throws to the outer catch and stops
                                // all remaining searches and the SKR decision.
                                Konto_Eröffnungsbilanzkonto = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty); 
                                Konto_Eröffnungsbilanzkonto = Convert.ToString(Convert.ToInt64(Konto_Eröffnungsbilanzkonto));
                                break;  
                            }
                        }
                          
                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++) 
                        {
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("kasse")) 
                            {
                                Konto_Kasse = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty); 
                                Konto_Kasse = Convert.ToString(Convert.ToInt64(Konto_Kasse));
                                break; 
                            } 
                        }
                             
                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++)
                        {
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("körperschaftsteuer")) 
                            {
                                Konto_Körperschaftsteuer = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty);
                                Konto_Körperschaftsteuer = Convert.ToString(Convert.ToInt64(Konto_Körperschaftsteuer));
                                break;
                            } 
                        }
 
                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++) 
                        { 
                            // Any account name starting with post matches, so the first such row
                            // is taken.
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("post"))
                            { 
                                Konto_postbank = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty);
                                Konto_postbank = Convert.ToString(Convert.ToInt64(Konto_postbank)); 
                                break;
                            }
                        }
                        //Hier noch die Abfrage für EDV rein weil gerne auch 'ERS' verwendet wird und im SKR03 öfters als EDV-Kosten vorkommt.
                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++) 
                        { 
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                Konto_EDV_Kosten = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty); 
                                Konto_EDV_Kosten = Convert.ToString(Convert.ToInt64(Konto_EDV_Kosten));
                                break; 
                            }
                        } 

                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++)
                        { 
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                            {
                                Konto_Saldenvortraege_Sachkonten = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty); 
                                Konto_Saldenvortraege_Sachkonten = Convert.ToString(Convert.ToInt64(Konto_Saldenvortraege_Sachkonten));
                                break; 
                            } 
                        }
                        for (int i = 1; i < DatensaetzeSachkonto.Count; i++) 
                        { 
                            // The account named verb. lul is stored as
                            // Konto_Umsatzsteuer_Verbindlichkeiten and is used both in the SKR
                            // rules and in the pair check below.
                            if (DatensaetzeSachkonto[i].Split(';').ElementAt(feld).Replace("\"", string.Empty).ToLower().StartsWith("verb. lul"))
                            {
                                Konto_Umsatzsteuer_Verbindlichkeiten = DatensaetzeSachkonto[i].Split(';').ElementAt(feld1).Replace("\"", string.Empty).Replace("S", string.Empty); 
                                Konto_Umsatzsteuer_Verbindlichkeiten = Convert.ToString(Convert.ToInt64(Konto_Umsatzsteuer_Verbindlichkeiten));
                                break; 
                            }
                        } 

                        // The rules run in order, and each applies only while SKR is still empty.
                        // A value already set, for example by the manual check, is kept, and the
                        // first matching rule wins. Kasse 1000 gives 3 and skips the later rules;
                        // with no Kasse account, the postbank account is tried next.
                        if (string.IsNullOrEmpty(mandantenstamm.SKR)) { if (Konto_Kasse.Contains("1000")) { mandantenstamm.SKR = "3"; } else if (Konto_Kasse.Contains("1600")) { mandantenstamm.SKR = "4"; } }
                        if (string.IsNullOrEmpty(mandantenstamm.SKR)) { if (Konto_postbank.Contains("1100")) { mandantenstamm.SKR = "3"; } else if (Konto_postbank.Contains("1700")) { mandantenstamm.SKR = "4"; } } 
                        // These are substring tests on the parsed numbers, so an EDV account
                        // number containing 27 anywhere gives 3.
                        if (string.IsNullOrEmpty(mandantenstamm.SKR)) { if (Konto_EDV_Kosten.Contains("27")) { mandantenstamm.SKR = "3"; } else if (Konto_EDV_Kosten.Contains("135")) { mandantenstamm.SKR = "4"; } } 
                        if (string.IsNullOrEmpty(mandantenstamm.SKR)) { if (Konto_Umsatzsteuer_Verbindlichkeiten.Contains("1600")) { mandantenstamm.SKR = "3"; } else if (Konto_Umsatzsteuer_Verbindlichkeiten.Contains("3300")) { mandantenstamm.SKR = "4"; } }
 
                        // This pair check runs after the rule chain and overrides its result when
                        // both accounts were found. The forderungen lul account 1100 with verb.
                        // lul 3000 sets 45, and 650 with 1340 sets 49. Any other pair keeps the
                        // earlier value.
                        if (!string.IsNullOrEmpty(Konto_Eröffnungsbilanzkonto) & !string.IsNullOrEmpty(Konto_Umsatzsteuer_Verbindlichkeiten)) 
                        {
                            if (Konto_Eröffnungsbilanzkonto.Contains("1100") & Konto_Umsatzsteuer_Verbindlichkeiten.Contains("3000"))
                            {
                                mandantenstamm.SKR = "45"; 
                            } 
                            else if (Konto_Eröffnungsbilanzkonto.Contains("650") & Konto_Umsatzsteuer_Verbindlichkeiten.Contains("1340"))
                            { 
                                mandantenstamm.SKR = "49";
                            }  
                        }
 
                        // Set whenever the account file was read without an exception, even if no
                        // rule above set SKR.
                        mandantenstamm.SkrArt = "ermittelt";
                    } 
                } 
                catch (Exception)
                { 
                } 

                // Financial Year 
                try
                {
                    List<string> PfadMandantFeldFormate = new List<string>();
                    List<string> DatensätzeMandantFeldFormate = new List<string>();  

                    // Only the first field-format file is used; the earlier count check already
                    // ended the method when more than one exists.
                    PfadMandantFeldFormate = Directory.EnumerateFiles(PathZeitraum, "*mandantfeldformate.csv".ToLower(), SearchOption.AllDirectories).ToList(); 
                    if (PfadMandantFeldFormate.Count > 0)
                    {
                        DatensätzeMandantFeldFormate = File.ReadAllLines(PfadMandantFeldFormate[0], encoding).ToList(); 
                        // Only the first data row is used, because both the success path and the
                        // fallback path break out of this loop.
                        for (int i = 1; i < DatensätzeMandantFeldFormate.Count; i++) 
                        {
                            try 
                            {
                                // Field 8 holds the general ledger account length; parsing drops
                                // quotes and leading zeros. The personal account length is one
                                // more, so "4" gives 4 and 5. A failure blanks both lengths, but
                                // the year is still tried.
                                mandantenstamm.LaengeSachkonten = Convert.ToString(Convert.ToInt32(DatensätzeMandantFeldFormate[i].Split(';').ElementAt(8).Replace("\"", string.Empty)));
                                mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
  
                                if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten)) 
                                {
                                    mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1); 
                                    mandantenstamm.Art_Laenge_Sachkonten = "ermittelt"; 
                                }
                            } 
                            catch (Exception) 
                            {
                                mandantenstamm.LaengeSachkonten = string.Empty; 
                                mandantenstamm.LaengePersonenkonten = string.Empty;
                            } 

                            try
                            {
                                // Field 12 is taken as the year text without validation, and the
                                // financial year is the full calendar year: year Y gives WjBeginn
                                // 01.01.Y and WjEnde 31.12.Y. ElementAt throws when the row has
                                // fewer than 13 fields, which switches to the fallback below.
                                mandantenstamm.Jahr = DatensätzeMandantFeldFormate[i].Split(';').ElementAt(12).Replace("\"", string.Empty); 
                                mandantenstamm.WjBeginnJahr = mandantenstamm.Jahr;
                                mandantenstamm.WjBeginnMonat = "01"; 
                                mandantenstamm.WjBeginnTag = "01";
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEndeJahr = mandantenstamm.Jahr;
                                mandantenstamm.WjEndeMonat = "12";
                                mandantenstamm.WjEndeTag = "31"; 
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr; 

                                fsCsv = new FileInfo(PfadMandantFeldFormate[0]); 
                                // PathOriginalFibu now points at the field-format file's folder,
                                // replacing the folder taken from index.xml.
                                mandantenstamm.PathOriginalFibu = fsCsv.DirectoryName; 
                                break;
                            } 
                            catch (Exception)
                            {
                                PfadMandantFeldFormate.Clear();
                                DatensätzeMandantFeldFormate.Clear(); 

                                // As a fallback, the first data row of the first
                                // *_mandantbuchungsjahre.csv supplies the year from field 1, with
                                // the same full-year dates. If that row fails too, the year fields
                                // keep their earlier values.
                                PfadMandantFeldFormate = Directory.EnumerateFiles(PathZeitraum, "*_mandantbuchungsjahre.csv".ToLower(), SearchOption.AllDirectories).ToList(); 
                                if (PfadMandantFeldFormate.Count > 0) 
                                {
                                    DatensätzeMandantFeldFormate = File.ReadAllLines(PfadMandantFeldFormate[0], encoding).ToList();
                                    for (int j = 1; j < DatensätzeMandantFeldFormate.Count; j++)
                                    { 
                                        try 
                                        {
                                            mandantenstamm.Jahr = DatensätzeMandantFeldFormate[j].Split(';').ElementAt(1).Replace("\"", string.Empty); 
                                            mandantenstamm.WjBeginnJahr = mandantenstamm.Jahr;
                                            mandantenstamm.WjBeginnMonat = "01"; 
                                            mandantenstamm.WjBeginnTag = "01";
                                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                            mandantenstamm.WjEndeJahr = mandantenstamm.Jahr;
                                            mandantenstamm.WjEndeMonat = "12";
                                            mandantenstamm.WjEndeTag = "31"; 
                                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr; 
 
                                            fsCsv = new FileInfo(PfadMandantFeldFormate[0]); 
                                            mandantenstamm.PathOriginalFibu = fsCsv.DirectoryName; 
                                            break;
                                        } 
                                        catch (Exception)
                                        {
                                            break;
                                        } 
                                    }
                                    PfadMandantFeldFormate.Clear(); 
                                    DatensätzeMandantFeldFormate.Clear(); 
                                }
                                // Leaves the row loop after the fallback, whether or not it found
                                // a year.
                                break;
                            } 
                        }
                        PfadMandantFeldFormate.Clear();
                        DatensätzeMandantFeldFormate.Clear(); 
                    }
                } 
                catch (Exception)
                { 
                } 

                // DLS - Adviser-Lawyer transfer data a version - a DLS folder included  
                {
                    // This block has no try, so a file-system error here is not caught in this
                    // method. Every dtb_mandant2.csv found below the folder is handed to
                    // MandantenstammGespeichert together with the record.
                    List<string> PathDLS = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                    if (PathDLS.Count > 0)
                    { 
                        mandantenstamm.MandantenstammGespeichert(mandantenstamm, PathDLS); 
                    } 
                }
            } 
            // Reached after the full read, and also when the check failed but ErrorResult did not
            // answer OK.
            mandantenstammEx.Add(mandantenstamm);
            return mandantenstammEx;
        }

        /// <summary> 
        /// Create multiple years if necessary.
        /// </summary> 
        /// <param name="PathZeitraum">Path.</param> 
        /// <param name="mandantenstamm">Mandantenstamm-class</param>
        private void AufteilungWirtschaftsJahre(string PathZeitraum, Mandantenstamm mandantenstamm)
        {
            // Looks for several Buchungsjournal.csv files below PathZeitraum. It sets
            // mandantenstamm.Result to false after splitting years into new folders, or when
            // journals lie in more than one folder. Otherwise Result stays as the caller set it.
            List<string> NeueVerzeichnisse = new List<string>();
            List<string> PathVerdichtungsKonten = Directory.EnumerateFiles(PathZeitraum, "*.*", SearchOption.AllDirectories).ToList();
            Dictionary<string, string> dicUserDir = new Dictionary<string, string>();
            List<string> NeuesVerzeichnis = new List<string>();
            List<FileInfo> fsCsv = new List<FileInfo>(); 
            FileInfo csvFileInfo; 
            List<FileInfo> fsCsvBuchungsjournal = new List<FileInfo>();
            List<FileInfo> fsNeueCsv = new List<FileInfo>(); 

            dicUserDir.Clear();
            fsNeueCsv.Clear(); 

            // Every branch of this loop body ends in break, so at most one file is looked at. It
            // is the first file whose full path contains none of DLS, AFA, ANLAG and Disk0001,
            // compared case-sensitively. That file only triggers the search; the journals are then
            // collected from the whole tree.
            foreach (string PathVerdichtungsKontoFolge in PathVerdichtungsKonten)
            { 
                csvFileInfo = new FileInfo(PathVerdichtungsKontoFolge); 

                if (!csvFileInfo.FullName.Contains("DLS") && !csvFileInfo.FullName.Contains("AFA") && !csvFileInfo.FullName.Contains("ANLAG") && !csvFileInfo.FullName.Contains("Disk0001")) 
                {
                    fsCsv.Add(csvFileInfo);
                    foreach (string file in Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathZeitraum, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.csv"))
                    {
                        csvFileInfo = new FileInfo(file); 
                        // The journal test is a case-sensitive substring of the full path, so
                        // x_Buchungsjournal.csv matches but buchungsjournal.csv does not.
                        // dicUserDir keeps one entry per folder, so its count is the number of
                        // distinct folders holding journals.
                        if (csvFileInfo.FullName.Contains("Buchungsjournal.csv")) 
                        {
                            fsCsvBuchungsjournal.Add(csvFileInfo); 
                            if (!dicUserDir.ContainsKey(csvFileInfo.DirectoryName)) { dicUserDir.Add(csvFileInfo.DirectoryName, csvFileInfo.FullName); } 
                        }
                    } 

                    // Several journals in a single folder lead to the split question, and several
                    // folders lead to the message further down. Zero or one journal leaves Result
                    // unchanged.
                    if (fsCsvBuchungsjournal.Count > 1 & dicUserDir.Count == 1)
                    { 
                        DialogResult result = MessageBox.Show("Es wurden " + fsCsvBuchungsjournal.Count.ToString() + " Jahre gefunden. Sollen die Jahre in neue Ordner aufgeteilt werden?\r\n\r\nOK = Jahre werden aufgeteilt\r\n\r\nAbbruch = Abbruch der Konvertierung", "SAGE", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
                        switch (result) 
                        {
                            case DialogResult.OK:
                                NeueVerzeichnisse.Clear(); 
                                string _PfadOriginalCsv;
                                string _UserPfad;
                                string _JahrPfad;
                                string _NeuerOrdner;
 
                                for (int i = 0; i <= fsCsvBuchungsjournal.Count - 1; i++) 
                                { 
                                    // For each journal, the year prefix is its name up to the
                                    // first underscore. For
                                    // ...\Mandant\Daten\X1_Buchungsjournal.csv the prefix is X1
                                    // and the new folder is ...\Mandant\X1, a sibling of the data
                                    // folder.
                                    csvFileInfo = new FileInfo(fsCsvBuchungsjournal[i].ToString());
                                    _PfadOriginalCsv = csvFileInfo.DirectoryName; 
                                    _UserPfad = csvFileInfo.Directory.Parent.FullName.ToString(); 
                                    _JahrPfad = csvFileInfo.Name.Split('_')[0];
                                    _NeuerOrdner = _UserPfad + "\\" + _JahrPfad; 
                                    NeueVerzeichnisse.Add(_NeuerOrdner);

                                    // An existing folder is reused, and files already in it are
                                    // overwritten by the copy below.
                                    if (!Directory.Exists(_NeuerOrdner)) { Directory.CreateDirectory(_NeuerOrdner); }

                                    fsNeueCsv.Clear(); 
                                    foreach (string filex in Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(_PfadOriginalCsv, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.*")) 
                                    {
                                        csvFileInfo = new FileInfo(filex); 
                                        // Only the top level of the journal's folder is searched.
                                        // A file is copied when its name contains the year prefix,
                                        // or when it is index.xml, kunden.csv, lieferanten.csv or
                                        // bankverbindungen.csv; every year folder gets those four.
                                        if (csvFileInfo.Name.Contains(_JahrPfad) || (csvFileInfo.FullName.ToLower().Contains("index.xml") | csvFileInfo.FullName.ToLower().Contains("kunden.csv") 
                                            || csvFileInfo.FullName.ToLower().Contains("lieferanten.csv") || csvFileInfo.FullName.ToLower().Contains("bankverbindungen.csv")))
                                        { 
                                            fsNeueCsv.Add(csvFileInfo);
                                        } 
                                    }

                                    // fsneusize is fixed before the loop starts, so each collected
                                    // file is copied exactly once.
                                    for (int jj = 0, fsneusize = fsNeueCsv.Count - 1; jj <= fsneusize; jj++) 
                                    {
                                        csvFileInfo = new FileInfo(fsNeueCsv[jj].ToString());
                                        string _Original = csvFileInfo.Name;
                                        try
                                        {
                                            // An existing target file is overwritten. A copy error
                                            // is shown, and the next file is still copied.
                                            Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(fsNeueCsv[jj].ToString(), Path.Combine(_NeuerOrdner, _Original), true);
                                        }
                                        catch (Exception ex)
                                        { 
                                            MessageBox.Show(ex.Message);
                                        } 
                                    }
                                }

                                // With Result false, MandantenstammAusWirtschaftsjahr reads none
                                // of the export files and returns after its failure check.
                                mandantenstamm.Result = false; 
                                break;
                            // Cancel leaves Result unchanged, so the caller goes on with the
                            // original folder.
                            case DialogResult.Cancel: 
                                break;
                        } 
                        break;
                    }
                    else if (fsCsvBuchungsjournal.Count > 1 & dicUserDir.Count > 1)
                    {
                        // Journals lie in more than one folder: the user is told to select single
                        // years, and Result is cleared.
                        MessageBox.Show("Sie haben mehr als einen Mandanten oder mehr als ein Jahr ausgewählt.\r\nBitte die Auswahl des Ordners prüfen und nur einzelne Jahre auswählen. Vielen Dank.", "SAGE", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        mandantenstamm.Result = false;
                        break; 
                    }
                    break;
                }
            } 
        }
        #endregion
    } 
} 
