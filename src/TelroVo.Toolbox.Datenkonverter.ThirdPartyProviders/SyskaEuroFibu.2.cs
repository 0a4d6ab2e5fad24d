/*
 * Reads a tab-separated GDPdU export, which is a set of text files plus an index.xml, and turns it
 * into client master data, account masters, bookings and balances for the converter. CanConvert
 * recognises the export by its file names. MandantenstammAusWirtschaftsjahr builds the client
 * record from stamm.txt, the s2, d2 and k2 files and an optional dtb_mandant2.csv. DatenEinlesen
 * picks the data files and first maps column names to positions from index.xml through
 * DatenfelderErmitteln, because every reader looks its columns up by name in those maps. Results
 * go into the ThirdPartyProvidersImport object, and its hint lists are static, so they are shared
 * across calls.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using System.Data;
using System.Xml;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;


using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;


using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{

    /// <summary>
    /// Implements IThirdPartyProvider. The read-only flags report fixed capabilities to the
    /// converter. Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung are the only
    /// settable properties, and nothing in this class reads them.
    /// </summary>
    class SyskaEuroFibu : IThirdPartyProvider
    {
        #region Setzen der Bedingungen für den Anbieter
        /// <summary>
        /// Returned as the preparation type; it matches the BUCHUNGSSL value "4" that Buchungen
        /// stamps on every imported booking.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// The Enabled/Checked pairs below work as follows. Posting, debtor, general ledger,
        /// creditor, client, G/L account and balance list options are offered and preselected.
        /// Fixed assets and open-item lists stay disabled and unchecked.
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

        public bool chk_Mandant_Enabled { get { return true; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }

        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        
        /// <summary>
        /// Reported as true to the caller. Inside this class, accounts are skipped through
        /// kontenrahmen_Alt.SkipKonto_Check and dictSkipkonten, not through this flag.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// All prefix options are switched off and both numeric prefixes are 0. The readers still
        /// honour faktoren.Praefix_Personen_Voranstellen, which comes from the caller and not from
        /// these properties.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// This class does not override ToString, so this yields the namespace-qualified type name.
        /// MandantenstammAusWirtschaftsjahr keeps only the part after the last dot.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }
        #endregion

        /// <summary>
        /// Code page 1252 is used for every ReadAllLines and PrepareData_LF call in this class; the
        /// setter allows another encoding before reading starts.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
      

        /// <summary>
        /// Detects the export by file names alone. It needs a file named exactly stamm.txt and one
        /// named exactly index.xml, plus any name containing b2 and any name containing s2. Names
        /// are lower-cased first, so case does not matter, and only the file name is tested, not
        /// its folder. An empty list yields false. For example, stamm.txt, index.xml, b2.txt and
        /// s2.txt pass together, while the same set without index.xml fails.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {

            string stamm = "stamm.txt";
            string buchungen = "b2";              
            string sachkonten = "s2";             
            string info = "index.xml";

            bool check_stamm = false;
            bool check_buchungen = false;            
            bool check_sachkonten = false;           
            bool check_info = false;

            foreach (String file in FremdanbieterInfos)
            {
                var fileInfo = new FileInfo(file);

                if (fileInfo.Name.ToLower().Equals(stamm)) check_stamm = true;

                // Contains rather than Equals, so these two characters may appear anywhere in the
                // name, not only at its start.
                if (fileInfo.Name.ToLower().Contains(buchungen)) check_buchungen = true;                              
                if (fileInfo.Name.ToLower().Contains(sachkonten)) check_sachkonten = true;               

                if (fileInfo.Name.ToLower().Equals(info)) check_info = true;
            }

            bool bcanconvert;
            // All four markers must have been seen. Each flag is only ever set and never reset, so
            // the order of the files does not matter.
            if (check_stamm && check_buchungen && check_sachkonten && check_info) bcanconvert = true;
            else bcanconvert = false;

            return bcanconvert;
        }

        /// <summary>
        /// Lists the provider names this class answers for; SetControls compares against it, and
        /// here it holds one entry.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<String> ProviderName = new List<string>();
            ProviderName.Add("SyskaEuroFibu");

            return ProviderName;
        }

        /// <summary>
        /// Returns true only when ProviderName equals an entry from EmbeddedProvider exactly, using
        /// case-sensitive string equality. Null or any other spelling gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool bSetcontrols = false;

            List<String> ProviderNamens = EmbeddedProvider();           
            foreach (var item in ProviderNamens)
            {
                if (item == ProviderName)
                {
                    bSetcontrols = true;
                    break;
                }
            }
            return bSetcontrols;
        }


        #region Mandantenstamm aus Wirtschaftsjahr ermitteln
        /// <summary>
        /// Builds the client master record for one period folder and returns it inside a list. With
        /// ErkennungArt "manuell" the Analyse check runs first and can end the method early. The
        /// record then gets its year from the first s2 file and its name, address, tax data and
        /// fiscal-year start from stamm.txt. Account-number lengths come from the s2, d2 and k2
        /// files. A returned record with Result false and an empty Mandantennummer tells the caller
        /// not to go on. The faktoren argument is not used here.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            StringReader stringReader;

            // Analyse carries MehrereJahreGefunden and ListNeuesVerzeichnis used below. In the
            // automatic path FremdanbieterCheckManuell is not called, so those values come from a
            // freshly created Analyse.
            var analyse = new Analyse();
            // list to separate multiple years
            var ListMandantenstamm = new List<Mandantenstamm>();


            //check for year manually
            var mandantenstamm = new Mandantenstamm();
            // Only the literal "manuell" triggers the check, which fills mandantenstamm and sets
            // its Result. Any other value, including null, marks the record as valid without
            // checking.
            if (ErkennungArt == "manuell") analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else mandantenstamm.Result = true;


            if (!mandantenstamm.Result)
            {
                    // When the analysis answers OK, the record is returned with Result still false
                    // and without the dtb_mandant2.csv step. Any other answer goes through
                    // MandantenstammErstellen and its CSV lookup.
                    if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                    {
                        //in die Liste aufnehmen
                        ListMandantenstamm.Add(mandantenstamm);
                        return ListMandantenstamm;
                    }
                    return MandantenstammErstellen(PathZeitraum, mandantenstamm, ListMandantenstamm);
            }

            //---------------------------------------------------------------------------------------------
            //check based on files if multiple years are in the path and prepare to ba divided up
            if (analyse.MehrereJahreGefunden)
            { 
                // Joins the new directories with CRLF so the message box shows each one on its own
                // line.
                string neueVerzeichnisse = string.Empty;
                foreach (string str in analyse.ListNeuesVerzeichnis)
                {
                    neueVerzeichnisse = neueVerzeichnisse + str + "\r\n";
                }


                //the message contains the allocated directorys
                MessageBox.Show("Die Jahre wurden im Ordner " + "\r\n\r\n" + neueVerzeichnisse + "\r\n" + "aufgeteilt. " +
                                "Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                // Clearing the number and Result marks the record as unusable; the user has to
                // start again with one of the split folders.
                mandantenstamm.Mandantennummer = string.Empty;

                mandantenstamm.Result = false;

                ListMandantenstamm.Add(mandantenstamm);
                return ListMandantenstamm;
            }

            //-----------------------------------------------------------------------------------------
            //stamm.txt check in folders available
            var listFiles = new List<string>();
            //suche nach s2
            listFiles = Directory.EnumerateFiles(PathZeitraum, "s2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            // Only the first s2 file found in any subfolder sets the year; without one, Jahr keeps
            // its earlier value.
            if (listFiles.Count() > 0)
            {
                var finfo = new FileInfo(listFiles.FirstOrDefault());
                // Removes every letter s and then the .txt suffix, leaving the remaining
                // characters. A file named s followed by four digits and .txt yields just those
                // digits. A non-numeric remainder later makes int.TryParse fail, so no fiscal-year
                // dates are set.
                mandantenstamm.Jahr = finfo.Name.Replace("s", string.Empty).Replace(".txt", string.Empty);
            }


            

            var lines = new List<string>();
            var listFilesStamm  = new List<string>();
            try
            {
                // Reads the first stamm.txt found in any subfolder. If none exists, this whole
                // block is skipped and Result keeps its earlier value.
                listFilesStamm = Directory.EnumerateFiles(PathZeitraum, "stamm.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (listFilesStamm.Count > 0)
                {
                    var finfo = new FileInfo(listFilesStamm.FirstOrDefault());

                    lines = File.ReadAllLines(listFilesStamm.FirstOrDefault(), encoding).ToList();

                    // Holds the month name of the fiscal-year start until all lines are read,
                    // since the dates can only be built once the month is known.
                    string Wirtschaftsanfang = string.Empty;

                    //read out the individual fields with the help of the headings
                    foreach (string st in lines)
                    {
                        // Each stamm.txt line is a tab-separated key/value pair: field 0 names the
                        // item and field 1 holds its value.
                        string[] zeile;
                        // The first attempt honours quoted fields. A line with unbalanced quotes
                        // makes ReadFields throw, so the catch parses the same text again and
                        // treats quotes as ordinary characters. This is why the values below still
                        // strip quote marks.
                        try
                        {
                            stringReader = new StringReader(st);
                            var parser = new TextFieldParser(stringReader);
                            parser.Delimiters = new string[] { "\t" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = true;
                            zeile = parser.ReadFields();
                            parser.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            stringReader = new StringReader(st);
                            var parser = new TextFieldParser(stringReader);
                            parser.Delimiters = new string[] { "\t" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = false;
                            zeile = parser.ReadFields();
                            parser.Dispose();

                            stringReader.Dispose();
                            stringReader = null;
                        }

                        // A line with fewer than two fields throws on zeile[1] here. The message
                        // is shown and reading continues with the next line.
                        try
                        {
                            // Keys are matched exactly and case-sensitively, and unknown keys are
                            // ignored. The client name fills both Kurzbezeichnung and Name1.
                            if (zeile[0].Equals("Mandant-Name"))
                            {
                                mandantenstamm.Kurzbezeichnung = zeile[1].Replace(@"""", "");
                                mandantenstamm.Name1 = mandantenstamm.Kurzbezeichnung;
                            }
                            else if (zeile[0].Equals("Mandant-Strasse"))
                            { mandantenstamm.Strasse = zeile[1].Replace(@"""", ""); }
                            else if (zeile[0].Equals("Mandant-PLZ/Ort"))
                            {
                                // The value is split on single spaces. With exactly three parts,
                                // part 0 becomes Plz and part 2 becomes Ort, so the middle part is
                                // dropped. Any other count puts the whole value into Ort and does
                                // not set Plz.
                                var plzort = zeile[1].Split(new char[] { ' ' });
                                if (plzort.Count() == 3)
                                {
                                    mandantenstamm.Plz = plzort[0];
                                    mandantenstamm.Ort = plzort[2];
                                }
                                else
                                    mandantenstamm.Ort = zeile[1].Replace(@"""", "");
                            }
                            else if (zeile[0].Equals("Mandant-UStID"))
                            { mandantenstamm.UstID = zeile[1].Replace(@"""", ""); }
                            else if (zeile[0].Equals("Mandant-Steuernummer"))
                            { mandantenstamm.SteuerNummer = zeile[1].Replace(@"""", ""); }
                            else if (zeile[0].Equals("Versteuerung"))
                            {
                                var strVersteuerung = zeile[1].Replace(@"""", "");

                                // Maps the two known taxation words to "soll" and "ist". Any other
                                // text, including an empty value, becomes "unbekannt".
                                switch (strVersteuerung)
                                {
                                    case "Sollversteuerung":
                                        mandantenstamm.VersteuerungsArt = "soll";
                                        break;
                                    case "Istversteuerung":
                                        mandantenstamm.VersteuerungsArt = "ist";
                                        break;
                                    default:
                                        mandantenstamm.VersteuerungsArt = "unbekannt";
                                        break;
                                }
                            }
                            else if (zeile[0].Equals("Geschäftsjahresbeginn"))
                            {
                                Wirtschaftsanfang = zeile[1].Replace(@"""", "");
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message);
                        }
                    }

                    //---------------------------------------------------------------
                    //Allocate fiscal year
                    if (int.TryParse(mandantenstamm.Jahr, out int iJahr))
                    {
                        // Runs only when Jahr is an integer. Each known month name sets WjBeginn
                        // to the first of that month in Jahr. WjEnde becomes the day before the
                        // same month one year later, so only Januar ends within Jahr itself. For
                        // Jahr N and Juli the result is 01.07.N to 30.06.N+1. An unlisted month
                        // name, or an empty one, leaves both dates unset.
                        switch (Wirtschaftsanfang)
                        {
                            case "Februar":
                                mandantenstamm.WjBeginn = "01.02." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.01." + (iJahr + 1);
                                break;
                            case "Oktober":
                                mandantenstamm.WjBeginn = "01.10." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "30.09." + (iJahr + 1);
                                break;
                            case "März":
                                mandantenstamm.WjBeginn = "01.03." + mandantenstamm.Jahr;
                                // February's length depends on the following year, so DaysInMonth
                                // gives 29 in a leap year and 28 otherwise. The end date is
                                // therefore 29.02 or 28.02 of N+1.
                                mandantenstamm.WjEnde = DateTime.DaysInMonth(iJahr + 1, 2) + ".02." + (iJahr + 1);
                                break;
                            case "Juli":
                                mandantenstamm.WjBeginn = "01.07." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "30.06." + (iJahr + 1);
                                break;
                            case "Januar":
                                mandantenstamm.WjBeginn = "01.01." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.12." + mandantenstamm.Jahr;
                                break;
                            case "April":
                                mandantenstamm.WjBeginn = "01.04." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.03." + (iJahr + 1);
                                break;
                            case "Mai":
                                mandantenstamm.WjBeginn = "01.05." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "30.04." + (iJahr + 1);
                                break;
                            case "Juni":
                                mandantenstamm.WjBeginn = "01.06." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.05." + (iJahr + 1);
                                break;
                            case "August":
                                mandantenstamm.WjBeginn = "01.08." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.07." + (iJahr + 1);
                                break;
                            case "September":
                                mandantenstamm.WjBeginn = "01.09." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.08." + (iJahr + 1);
                                break;
                            case "November":
                                mandantenstamm.WjBeginn = "01.11." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "31.10." + (iJahr + 1);
                                break;
                            case "Dezember":
                                mandantenstamm.WjBeginn = "01.12." + mandantenstamm.Jahr;
                                mandantenstamm.WjEnde = "30.11." + (iJahr + 1);
                                break;
                        }//switch-ende----------------------------------------
                    }
                    //----------------------------------------------------------------


                    //Kopiere auch gleich den Ordnerpfad mit
                    mandantenstamm.PathOriginalFibu = finfo.DirectoryName;

                    //Kopiere den Anbieter mit in die Stammdatenspeicherung
                    mandantenstamm.Provider = NameDerKlasse.Split('.').Last();

                    // Result becomes true only after stamm.txt was read completely.
                    mandantenstamm.Result = true;
                }
            }
            catch (Exception ex)
            {
                // Any failure while reading stamm.txt replaces the record with a fresh
                // Mandantenstamm. The year, PathOriginalFibu and every field read so far are lost,
                // and processing continues with the length checks on that empty record.
                MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                mandantenstamm = new Mandantenstamm(); 
            }

            //---------------------------------------------------------------------------------------------------------------
            //Prüfe welche skr-SachkontoLängen hier vorliegen und an den eigentlichen Mandanenstamm übergeben
            try
            {
                //SkrCheck ---------------------------------------------------------------------------------------------
                var filesBank1 = new List<string>();
                // The filesBank lists hold file paths, and the other lists hold file lines.
                // HeadLineOfSachkonten receives every line of the first s2 file, header included.
                var HeadLineOfSachkonten = new List<string>();
                var filesBank2 = new List<string>();
                var FileDebitors = new List<string>();
                var filesBank3 = new List<string>();
                var FileKreditors = new List<string>();


                #region
                // Searches for the first s2 file again. Each loop below skips the header row,
                // tests column 1 for a name prefix and takes the account number from column 0 of
                // the first matching row.
                filesBank1 = Directory.EnumerateFiles(PathZeitraum, "s2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (filesBank1.Count() > 0)
                {

                    HeadLineOfSachkonten = File.ReadAllLines(filesBank1[0], encoding).ToList();

                    //read out the individual fields based on the header
                    int iSpalteZwei = 1;
                    // Column indexes: iSpalteZwei points at the account name that is searched,
                    // iSpalteEins at the account number that is taken.
                    int iSpalteEins = 0;
                    // Each variable stays empty when no row matches its prefix, and SkrParameter
                    // then receives that empty string.
                    var sachkonto = string.Empty;
                    var forderungen = string.Empty;
                    var kasse = string.Empty;
                    var edv = string.Empty;
                    var svkto = string.Empty;
                    var verbind = string.Empty;
                    var geldtransit = string.Empty;
                    //Bank1
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        // The name is stripped of quotes and lower-cased before the test, so "Bank
                        // 1" in any case matches. A row without a tab makes ElementAt(1) throw,
                        // and the outer catch then reports it and skips all remaining checks.
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("bank 1"))
                        {
                            sachkonto = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            // Round-tripping through Int64 drops leading zeros, e.g. "01200"
                            // becomes "1200", so the length reflects the real digit count. A
                            // non-numeric number throws here and the outer catch reports it and
                            // skips the rest of the length checks.
                            sachkonto = Convert.ToString(Convert.ToInt64(sachkonto));
                            break;
                        }
                    }
                    //Forderungen
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        // Same search as for the bank account; any name beginning with "forderun"
                        // matches.
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("forderun"))
                        {
                            forderungen = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            forderungen = Convert.ToString(Convert.ToInt64(forderungen));
                            break;
                        }
                    }
                    //Geldtransit
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        // Every loop stops at its first match, so a later row with the same prefix
                        // is ignored.
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("geldtransit"))
                        {
                            geldtransit = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                            break;
                        }
                    }
                    //Kasse
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("kasse"))
                        {
                            kasse = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            kasse = Convert.ToString(Convert.ToInt64(kasse));
                            break;
                        }
                    }
                    //Edv
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("edv"))
                        {
                            edv = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            edv = Convert.ToString(Convert.ToInt64(edv));
                            break;
                        }
                    }
                    //svkto
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("svkto"))
                        {
                            svkto = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            svkto = Convert.ToString(Convert.ToInt64(svkto));
                            break;
                        }
                    }
                    //verbind
                    foreach (string st in HeadLineOfSachkonten.Skip(1))
                    {
                        // The dot is part of the prefix, so the name must begin with exactly these
                        // eight characters.
                        if (st.Split('\t').ElementAt(iSpalteZwei).Replace(@"""", string.Empty).ToLower().StartsWith("verbind."))
                        {
                            verbind = st.Split('\t').ElementAt(iSpalteEins).Replace(@"""", string.Empty);
                            verbind = Convert.ToString(Convert.ToInt64(verbind));
                            break;
                        }
                    }

                    // Hands all seven numbers, in this fixed order, to SkrParameter on the record.
                    // This call happens only when an s2 file was found.
                    mandantenstamm.SkrParameter(mandantenstamm, sachkonto, forderungen, geldtransit, kasse, edv, svkto, verbind);
                }
                #endregion

                //Count personal length ---------------------------------------------------------------------------------------
                filesBank2 = Directory.EnumerateFiles(PathZeitraum, "d2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // length collects creditor number lengths and lenghtPersonaccount collects debtor
                // number lengths. lenghtAll holds both, in reading order.
                var length = new List<int>();
                var lenghtPersonaccount = new List<int>();
                var lenghtAll = new List<int>();
                // Debtor numbers come from column 0 of the first d2 file and creditor numbers from
                // column 0 of the first k2 file; header rows are skipped. A missing file leaves
                // its list empty.
                if (filesBank2.Count > 0)
                {

                    //debitors
                    FileDebitors = File.ReadAllLines(filesBank2[0], encoding).ToList();

                    foreach (string line in FileDebitors.Skip(1))
                    {
                        var debitor = line.Split('\t').ElementAt(0).Replace(@"""", string.Empty);
                        double outDouble;
                        // Parsing as double and printing it back drops leading zeros, so "010001"
                        // counts as length 5. A non-numeric number keeps the length of its raw
                        // text.
                        if (double.TryParse(debitor, out outDouble)) debitor = outDouble.ToString();

                        lenghtPersonaccount.Add(debitor.Length);
                        lenghtAll.Add(debitor.Length);
                    }
                }
                filesBank3 = Directory.EnumerateFiles(PathZeitraum, "k2*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (filesBank3.Count > 0)
                {
                    //kreditors
                    FileKreditors = File.ReadAllLines(filesBank3[0], encoding).ToList();


                    foreach (string line in FileKreditors.Skip(1))
                    {
                        var debitor = line.Split('\t').ElementAt(0).Replace(@"""", string.Empty);
                        double outDouble;
                        if (double.TryParse(debitor, out outDouble)) debitor = outDouble.ToString();

                        length.Add(debitor.Length);
                        lenghtAll.Add(debitor.Length);
                    }
                }
                //Check if personal count is different and show an errormessage
                mandantenstamm.Personen_Laengen(mandantenstamm, lenghtPersonaccount, length, lenghtAll);

                //check if error in class and enhance message
                if (!mandantenstamm.Result)
                {
                    // Personen_Laengen, called above with the three length lists, can leave Result
                    // false. The record is then returned at once with Mandantennummer cleared and
                    // without the dtb_mandant2.csv step.
                    mandantenstamm.Mandantennummer = string.Empty;
                    ListMandantenstamm.Add(mandantenstamm);
                    return ListMandantenstamm;
                }
                                
                // Empties the working lists before the normal exit.
                lenghtPersonaccount.Clear();
                length.Clear();
                lenghtAll.Clear();
                filesBank3.Clear();
                FileKreditors.Clear();
                filesBank2.Clear();
                FileDebitors.Clear();
                filesBank1.Clear();
                HeadLineOfSachkonten.Clear();               
            }
            catch (Exception ex)
            {
                // A failure anywhere in the length checks, for example a non-numeric account
                // number in the s2 file, is shown and then passed over. The record still goes on
                // to MandantenstammErstellen.
                MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }


            lines.Clear();
            listFilesStamm.Clear();
            listFiles.Clear();

            // Normal exit: the record, however complete, goes through the optional CSV merge and
            // is appended to the list.
            return MandantenstammErstellen(PathZeitraum, mandantenstamm, ListMandantenstamm);

        }

        /// <summary>
        /// Searches every subfolder for dtb_mandant2.csv. Any file found is merged into the record
        /// by MandantenstammGespeichert, which receives all matching paths. The record is then
        /// appended to the list passed in, and that same list instance is returned.
        /// </summary>
        private List<Mandantenstamm> MandantenstammErstellen(string PathZeitraum, Mandantenstamm mandantenstamm, List<Mandantenstamm> ListMandantenstamm)
        {
            // mandantstammCSV
            var csvFiles = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            // Without a match the record is appended unchanged.
            if (csvFiles.Count > 0) mandantenstamm.MandantenstammGespeichert(mandantenstamm, csvFiles);

            //---------------------------------------------------------
            //In die Liste aufnehmen
            ListMandantenstamm.Add(mandantenstamm);

            return ListMandantenstamm;
        }
        #endregion

        /// <summary>
        ///  Einlesen der Daten aus den Exportdateien und Übergabe an die Listen
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,  Faktoren faktoren,
                                  Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Each variable holds the full path of the file to read for one kind of data. It stays
            // empty when no matching file was found or its option is off; sachExistiert holds the
            // balance list path.
            string bufName = String.Empty;
            string debName = String.Empty;
            string kreName = String.Empty;
            string sachName = String.Empty;
            string sachExistiert = string.Empty;


            //Start: Pfade fertig machen--------------------------------

            //hier werden die entsPrechenden Texte selektiert
            foreach (string path in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                // Files are classified by their lower-cased name prefix. When several files share
                // a prefix, the one enumerated last wins, because each match overwrites the stored
                // path.
                var fileInfo = new System.IO.FileInfo(path);
                string namen = fileInfo.Name.ToLower();

                // checking for s2 extension meaning mainaccount
                if (namen.StartsWith("s2"))
                {
                    // The path is kept only when the matching Chk_ option in faktoren is on, so a
                    // switched-off part is never read.
                    if (faktoren.Chk_Sachkonten) sachName = fileInfo.FullName;
                }
                // debitors
                else if (namen.StartsWith("d2"))
                {
                    if (faktoren.Chk_Debitoren) debName = fileInfo.FullName;
                }
                // creditors
                else if (namen.StartsWith("k2"))
                {
                    if (faktoren.Chk_Kreditoren) kreName = fileInfo.FullName;
                }
                // bookings
                else if (namen.StartsWith("b2"))
                {
                    if (faktoren.Chk_Buchungen) bufName = fileInfo.FullName;
                }
                //balances activation / Saldenliste
                else if (namen.StartsWith("sald2"))
                {
                    // Names starting with sald2 do not start with s2, so the first branch never
                    // takes them.
                    if (faktoren.Chk_Saldenlisten) sachExistiert = fileInfo.FullName;
                }
            }



            //wenn der neue Skr eine 45 ist, fügt dem durch die Konvertierungstabelle ein Konto 9000 hinzu
            if (faktoren.Skr_Neu == "45")
            {
                // Scales 9000 to the old G/L number length. Length 4 gives factor 1 and each
                // further digit multiplies it by 10, so length 6 adds "900000" to the skip list. A
                // length outside 4 to 15 leaves the factor at 0, which adds the key "0".
                long faktorLaenge = 0;
                if (faktoren.Alt_Skr_Laenge_Sachkonten == 4) faktorLaenge = 1;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5) faktorLaenge = 10;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6) faktorLaenge = 100;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7) faktorLaenge = 1000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8) faktorLaenge = 10000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9) faktorLaenge = 100000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10) faktorLaenge = 1000000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11) faktorLaenge = 10000000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12) faktorLaenge = 100000000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13) faktorLaenge = 1000000000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14) faktorLaenge = 10000000000;
                else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15) faktorLaenge = 100000000000;
                // ContainsKey guards the Add, which would throw on a key already present in
                // dictSkipkonten.
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9000 * faktorLaenge)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9000 * faktorLaenge), 0);
                }
            }
            //hier die Datenfelder ermitteln-----------------------------
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            //hier werden die Stammdaten eingelesen
            if (sachName != String.Empty)
            {
                // DatenfelderErmitteln, called just above, has to run before any reader: a reader
                // skips every row when its Kontonummer column is missing from the maps. The
                // readers then run in a fixed order: G/L accounts, debtors, creditors, bookings
                // and finally the balance list. A reader is skipped when its path stayed empty.
                Sachkontenstamm(sachName, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (debName != String.Empty)
            {
                Debitorenstamm(debName, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (kreName != String.Empty)
            {
                Kreditorenstamm(kreName, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (bufName != String.Empty)
            {
                Buchungen(bufName, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // A missing balance list is reported as an error. The method still returns normally
            // with whatever the other readers produced.
            if (sachExistiert != string.Empty)
            {
                Saldenliste(sachExistiert, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        /// <summary>
        /// Einlesen der index.xml
        /// </summary>
        /// <param name="faktoren"></param>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All five maps are replaced first, so positions from an earlier run never carry over.
            // If index.xml is missing or broken, they stay empty and the readers skip every row.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            var infoXml = "index.xml";

            var lines = new List<string>();

            //hier werden die entsPrechenden Texte selektiert
            lines = Directory.EnumerateFiles(faktoren.Path_Import, infoXml.ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            // index.xml is searched in every subfolder under Path_Import, and only the first match
            // is loaded.
            if (lines.Count > 0 )
            {
                // DirectoryInfo only supplies the absolute path; File.Exists then confirms that it
                // is a file.
                var doc = new DirectoryInfo(lines.First());

                string doci = doc.FullName; 
                if (File.Exists(doci))
                {
                    var xmlDoc = new XmlDocument();
                    // With no resolver, loading does not fetch external DTDs or entities
                    // referenced by the file.
                    xmlDoc.XmlResolver = null;
                    try
                    {
                        // Load throws on malformed XML. A Table without a URL child makes
                        // InnerText throw too, because the null check comes after it. Both cases
                        // land in the catch below, which ends the walk even if some maps were
                        // already filled.
                        xmlDoc.Load(System.IO.Path.Combine(doci)); 
                    
                    //hier wird die xml eingelesen

                    foreach (XmlNode item in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))
                    {
                        // Each Table is routed by the lower-cased prefix of its URL, which names
                        // the file it describes: s2, d2, k2, b2 or sald2. Tables with any other
                        // prefix are ignored.
                        if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("s2"))
                        {
                            // The children of VariableLength are the columns in file order. Their
                            // running position becomes the index the readers pass to csv[...]. If
                            // Kontonummer is the first child and Name the second, the map holds
                            // Kontonummer→0 and Name→1.
                            XmlNode fields = item.SelectSingleNode("VariableLength");
                            // A missing VariableLength leaves fields null, so the loop throws and
                            // the catch moves on to the next Table.
                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in fields.ChildNodes)
                                {
                                    var datenFelder = new Datenfeld();
                                    // A child without a Name element is skipped by continue before
                                    // i++, so it takes no position. A duplicate name keeps its
                                    // first position but still advances the counter.
                                    try
                                    { datenFelder.Feld = node.SelectSingleNode("Name").InnerText; }
                                    catch { continue; }

                                    if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenFelder.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(datenFelder.Feld, i);
                                    }
                                    i++;
                                }
                            }
                            catch { continue; }

                        }
                        else if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("d2"))
                        {
                            // Same mapping for the debtor file into Dict_Debitoren.
                            XmlNode fields = item.SelectSingleNode("VariableLength");
                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in fields.ChildNodes)
                                {

                                    var datenFelder = new Datenfeld();
                                    try
                                    { datenFelder.Feld = node.SelectSingleNode("Name").InnerText; }
                                    catch { continue; }

                                    if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenFelder.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Debitoren.Add(datenFelder.Feld, i);
                                    }
                                    i++;
                                }
                            }
                            catch { continue; }
                        }

                        else if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("k2"))
                        {
                            // Same mapping for the creditor file into Dict_Kreditoren.
                            XmlNode fields = item.SelectSingleNode("VariableLength");
                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in fields.ChildNodes)
                                {
                                    var datenFelder = new Datenfeld();
                                    try
                                    { datenFelder.Feld = node.SelectSingleNode("Name").InnerText; }
                                    catch { continue; }

                                    if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenFelder.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Kreditoren.Add(datenFelder.Feld, i);
                                    }
                                    i++;
                                }
                            }
                            catch { continue; }
                        }
                        else if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("b2"))
                        {
                            // Same mapping for the booking file into Dict_Buchungen.
                            XmlNode fields = item.SelectSingleNode("VariableLength");
                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in fields.ChildNodes)
                                {
                                    var datenFelder = new Datenfeld();
                                    try
                                    { datenFelder.Feld = node.SelectSingleNode("Name").InnerText; }
                                    catch { continue; }

                                    if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenFelder.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Buchungen.Add(datenFelder.Feld, i);
                                    }
                                    i++;
                                }
                            }
                            catch { continue; }
                        }
                        else if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("sald2"))
                        {
                            // Same mapping for the balance list into Dict_Saldenliste; its empty
                            // catch has the same effect as continue, since nothing follows in the
                            // loop.
                            XmlNode fields = item.SelectSingleNode("VariableLength");
                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in fields.ChildNodes)
                                {
                                    var datenFelder = new Datenfeld();
                                    try
                                    { datenFelder.Feld = node.SelectSingleNode("Name").InnerText; }
                                    catch { continue; }

                                    if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenFelder.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Saldenliste.Add(datenFelder.Feld, i);
                                    }
                                    i++;
                                }
                            }
                            catch { }
                        }
                    }
                    }
                    catch (Exception ex_alle)
                    {
                        // Shown when index.xml cannot be loaded or walked. The method still
                        // returns normally, and DatenEinlesen goes on calling the readers with
                        // whatever maps were built.
                        MessageBox.Show(ex_alle.Message + Environment.NewLine + Environment.NewLine +
                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                        "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                        "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                }
                else
                {
                    // Reached only when the path found by the search no longer exists as a file.
                    MessageBox.Show( "Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                lines.Clear();
            }
        }

        /// <summary>
        /// Einlesen der Debitoren
        /// </summary>
        /// <param name="path"></param>
        void Debitorenstamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows arrive split on tabs from Faktoren.PrepareData_LF. Row 0 is the header and is
            // skipped; each later row is one debtor, read through the column positions in
            // Dict_Debitoren.
            List<string[]> PrepareStammData = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            // Counts data rows from 1 and is passed to ErrorResult so that a failure can name its
            // row.
            var Index = 0;
            
            foreach (String[] csv in PrepareStammData.Skip(1))
            {
                // A new record for each row, so skipped or rejected rows never share state with
                // accepted ones.
                var personenKonten = new Personenkonto();
                Index++;
                try
                {
                    //fügt für jeden Eintrag neue Datensätze hinzu

                    personenKonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenKonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index = 0;
                    // A row is taken only when the Kontonummer column is known; otherwise the else
                    // at the end skips every row.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Kontonummer", out index))
                    {
                        personenKonten.AltKonto = csv[index].Replace(@"""", @"");

                        // The prefix is added before the numeric normalisation, so it becomes part
                        // of the number: prefix "1" and "0042" give "10042", which parsing leaves
                        // as 10042.
                        if (faktoren.Praefix_Personen_Voranstellen) personenKonten.AltKonto = faktoren.Praefix_Debitor + personenKonten.AltKonto;

                        double outDouble;
                        if (double.TryParse(personenKonten.AltKonto, out outDouble)) personenKonten.AltKonto = outDouble.ToString();

                        // Maps the old number into the new chart; the result is tested right after
                        // for being numeric.
                        personenKonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenKonten.AltKonto, faktoren.KrWechselAktiv);
                        double KontoIsDouble;
                        // A non-numeric result means there is no mapping. Without a chart change
                        // the row is flagged Abgelehnt and listed for the user; with a chart
                        // change it is dropped silently. The hint list is static, so it collects
                        // entries from every reader and every call.
                        if (!double.TryParse(personenKonten.KONTO, out KontoIsDouble) )
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenKonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenKonten);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true) continue;
                        }
                        else
                        {
                            // A multiplier above 1 widens the number, so KONTO 10042 with
                            // multiplier 10 becomes 100420; 0 or 1 leaves it unchanged.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenKonten.KONTO = Convert.ToString(Convert.ToInt64(personenKonten.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The new number must lie within Neu_Skr_Von_Debitoren to
                            // Neu_Skr_Bis_Debitoren inclusive. Outside that range
                            // Error_Multiplizieren asks the user. OK lists the row as a hint and
                            // carries on. Any other answer returns at once, leaving the rest of
                            // the file unread and the list unsorted.
                            if (Convert.ToInt64(personenKonten.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                                Convert.ToInt64(personenKonten.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (personenKonten.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenKonten);
                                    continue;
                                }
                                else return;
                            }
                        }
                    }
                    else continue;

                    // Optional columns are copied only when index.xml named them, with quote marks
                    // removed. Name fills both the short and the long description.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out index))
                    {
                        personenKonten.KURZBEZ = csv[index].Replace(@"""", @"");
                        personenKonten.BEZEICHNUNG = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out index))
                    {
                        personenKonten.STRASSE = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out index))
                    {
                        personenKonten.PLZ = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out index))
                    {
                        personenKonten.ORT = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Land", out index))
                    {
                        // Every "DE" in the value becomes "D", and a two-character raw value is
                        // also kept as LandIsoCode. So "DE" gives LAND "D" and LandIsoCode "DE".
                        personenKonten.LAND = csv[index].Replace(@"""", @"").Replace(@"DE", "D");
                        if (csv[index].Replace(@"""", @"").Length == 2)
                        {
                            personenKonten.LandIsoCode = csv[index].Replace(@"""", @"");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefon", out index))
                    {
                        personenKonten.TELEFON1 = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Fax", out index))
                    {
                        personenKonten.TELEFAX = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Emailadresse", out index))
                    {
                        personenKonten.EMAIL = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Steuernummer", out index))
                    {
                        personenKonten.STEUERNUMMER = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIDNummer", out index))
                    {
                        personenKonten.USTID = csv[index].Replace(@"""", @"");
                    }

                    // Only rows that get this far are tagged D and added; every skip above uses
                    // continue.
                    personenKonten.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenKonten);
                }
                catch (Exception ex)
                {
                    // Any exception in the row, such as a short row or a number that
                    // Convert.ToInt64 rejects, goes to ErrorResult with the row number. OK
                    // continues with the next row; anything else stops reading.
                    if (personenKonten.ErrorResult(ex, Index).ToString() == "OK") continue;
                    else return;
                }
            }

            PrepareStammData.Clear();

            try
            {
                // Sorts numerically by KONTO. If any KONTO is not an Int64, the exception is
                // swallowed and the list keeps its insertion order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch
            {
            }
        }
        /// <summary>
        /// Einlesen der Kreditoren
        /// </summary>
        /// <param name="path"></param>
        void Kreditorenstamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Mirrors Debitorenstamm for the k2 file. It uses the same column names with the
            // creditor prefix and creditor number range, tags records K and adds them to
            // ListeStammKreditoren.
            List<string[]> PrepareStammData = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            var index2 = 0;
            foreach (String[] csv in PrepareStammData.Skip(1))
            {
                var personenKonten = new Personenkonto();
                index2++;

                try
                {
                    //fügt für jeden Eintrag neue Datensätze hinzu
                    personenKonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenKonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int index = 0;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Kontonummer", out index))
                    {
                        personenKonten.AltKonto = csv[index].Replace(@"""", @"");

                        if (faktoren.Praefix_Personen_Voranstellen)
                            personenKonten.AltKonto = faktoren.Praefix_Kreditor + personenKonten.AltKonto;

                        double outDouble;
                        if (double.TryParse(personenKonten.AltKonto, out outDouble)) personenKonten.AltKonto = outDouble.ToString();

                        personenKonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenKonten.AltKonto, faktoren.KrWechselAktiv);
                        double KontoIsDouble;
                        if (!double.TryParse(personenKonten.KONTO, out KontoIsDouble) )
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenKonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenKonten);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true) continue;
                        }
                        else
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenKonten.KONTO = Convert.ToString(Convert.ToInt64(personenKonten.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // Range check against the creditor limits; any answer other than OK in
                            // Error_Multiplizieren ends the whole read at once.
                            if (Convert.ToInt64(personenKonten.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                                Convert.ToInt64(personenKonten.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenKonten.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenKonten);
                                    continue;
                                }
                                else return;
                            }

                        }
                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out index))
                    {
                        personenKonten.KURZBEZ = csv[index].Replace(@"""", @"");
                        personenKonten.BEZEICHNUNG = csv[index].Replace(@"""", @"");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out index))
                    {
                        personenKonten.STRASSE = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out index))
                    {
                        personenKonten.PLZ = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out index))
                    {
                        personenKonten.ORT = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Land", out index))
                    {
                        personenKonten.LAND = csv[index].Replace(@"""", @"").Replace(@"DE", "D");
                        if (csv[index].Replace(@"""", @"").Length == 2)
                        {
                            personenKonten.LandIsoCode = csv[index].Replace(@"""", @"");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefon", out index))
                    {
                        personenKonten.TELEFON1 = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Fax", out index))
                    {
                        personenKonten.TELEFAX = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Emailadresse", out index))
                    {
                        personenKonten.EMAIL = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Steuernummer", out index))
                    {
                        personenKonten.STEUERNUMMER = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIDNummer", out index))
                    {
                        personenKonten.USTID = csv[index].Replace(@"""", @"");
                    }

                    personenKonten.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenKonten);
                }
                catch (Exception ex)
                {
                    if (personenKonten.ErrorResult(ex, index2).ToString() == "OK") continue;
                    else return;
                }
            }

            PrepareStammData.Clear();

            // This sort is not wrapped in try, so a KONTO that does not parse as Int64 throws out
            // of Kreditorenstamm to DatenEinlesen's caller.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Sachstammdaten einlesen
        /// </summary>
        /// <param name="path"></param>
        void Sachkontenstamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the s2 file. Each data row becomes a Sachkonto whose KONTO is mapped through
            // Konverter_Konto_Sachkonten. A mapped number containing a dot is split into a main
            // account and an Unterkonto.
            List<string[]> PrepareStammData = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            var Index = 0;

            foreach (String[] csv in PrepareStammData.Skip(1))
            {
                var item = new Sachkonto();
                var unterkonto = new Unterkonto();

                Index++;
                try
                {
                    //fügt für jeden Eintrag neue Datensätze hinzu
                    item.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    item.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int index;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontonummer", out index))
                    {
                        item.AltKonto = csv[index].Replace(@"""", @"").ToString();

                        double outDouble;
                        // Leading zeros go before the mapping lookup, so "00480" becomes "480".
                        if (double.TryParse(item.AltKonto, out outDouble)) item.AltKonto = outDouble.ToString();

                        item.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(item.AltKonto, faktoren.KrWechselAktiv);

                        double KontoIsDouble;
                        // Rejection works as for persons: flagged and listed when no chart change
                        // is active, dropped otherwise. No prefix or multiplier is applied to G/L
                        // accounts.
                        if (!double.TryParse(item.KONTO, out KontoIsDouble) )
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                item.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(item);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true) continue;
                        }
                        else
                        {
                            // A mapped number of exactly "0" drops the row without a hint.
                            if (item.KONTO == "0") continue;
                        }
                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out index))
                    {
                        item.KURZBEZ = csv[index].Replace(@"""", @"");
                        item.BEZEICHNUNG = csv[index].Replace(@"""", @"");
                    }

                    // A dot marks a sub-account. "1200.5" keeps 1200 as KONTO and registers
                    // sub-account 5 with the old name under it, after which the main record's
                    // names are blanked. Mandant_Nummer_Neu must parse as Int64 for that call, or
                    // the row goes to ErrorResult.
                    var splitKonto = item.KONTO.Split(new char[] { '.' });
                    if (splitKonto.Length > 1)
                    {
                        item.KONTO = splitKonto[0];
                        //suche nach dem passenden Unterkonto
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitKonto[1], item.BEZEICHNUNG, splitKonto[0]);
                        item.KURZBEZ = "";
                        item.BEZEICHNUNG = "";
                    }

                    // Sachkonto_Nummern_Erweitern runs only for a numeric KONTO; a non-numeric one
                    // is treated like a failed mapping.
                    if (double.TryParse(item.KONTO, out double kontoDouble)) item.Sachkonto_Nummern_Erweitern(item, faktoren);
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            item.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(item);
                        }
                        continue;
                    }

                    item.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(item);
                }
                catch (Exception ex)
                {
                    if (item.ErrorResult(ex, Index).ToString() == "OK") continue;
                    else return;
                }
            }

            PrepareStammData.Clear();

            try
            {
                // Swallowed like the debtor sort, so an unparsable KONTO leaves insertion order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch
            {
            }
        }
        /// <summary>
        /// Einlesen der Buchungen
        /// </summary>
        /// <param name="path"></param>
        void Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Bookings are collected locally and handed over in one call after the loop. If
            // ErrorResult ends reading early, the return skips that hand-over and no booking of
            // this file is passed on.
            var ListeEinzelBuchungsSaetze = new List<Buchung>();

            List<string[]> PrepareStammData = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);
            var index4 = 0;
            
            foreach (String[] csv in PrepareStammData.Skip(1))
            {
                var item = new Buchung();
                var unterkonto = new Unterkonto();

                index4++;
                try
                {
                    //fügt für jeden Eintrag neue Datensätze hinzu
                    item.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out index))
                    {
                        item.AltKonto = csv[index].Replace(@"""", @"");
                        double outDouble;
                        if (double.TryParse(item.AltKonto, out outDouble)) item.AltKonto = outDouble.ToString();

                        // The skip list is checked with the normalised old number. A listed
                        // account, including the scaled 9000 added in DatenEinlesen, drops the
                        // booking before any mapping.
                        bool sp_Konto = false;
                        if (double.TryParse(item.AltKonto, out outDouble) )
                            sp_Konto = kontenrahmen_Alt.SkipKonto_Check( (Convert.ToInt64(item.AltKonto)).ToString() );
                        else
                            sp_Konto = kontenrahmen_Alt.SkipKonto_Check(item.AltKonto);

                        if (sp_Konto == true) continue;

                        // Ermitteln_Konto maps the old account and may set Abgelehnt. A rejected
                        // booking goes to the static hint list and is not imported.
                        item.KONTO = item.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (item.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(item);
                            continue;
                        }
                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out index))
                    {
                        item.AltGegenkonto = csv[index].Replace(@"""", @"");
                        // An empty counter account falls back to Neu_Skr_VerrechnungsKonto before
                        // it is normalised and mapped.
                        if (string.IsNullOrEmpty(item.AltGegenkonto))
                            item.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        double outDouble;
                        if (double.TryParse(item.AltGegenkonto, out outDouble)) item.AltGegenkonto = outDouble.ToString();

                        item.GEGENKONTO = item.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (item.Abgelehnt == true)
                        {
                            // For the hint list, the rejected counter account is copied into
                            // AltKonto and KONTO, so the entry shows the account that failed
                            // rather than the main one.
                            item.AltKonto = item.AltGegenkonto;
                            item.KONTO = item.GEGENKONTO;

                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(item);
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungszaehler", out index))
                    {
                        item.Buchungssatznummer = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out index))
                    {
                        item.BELEGDATUM = csv[index].Replace(@"""", @"");

                        #region Boolscher Wert für Buchungszeitraum
                        // Convert.ToDateTime uses the current culture. An unparsable date throws,
                        // and the row goes to ErrorResult.
                        item.BelegdatumsPruefung_mit_BuchungsdatumTag( Convert.ToDateTime(item.BELEGDATUM), faktoren);
                        #endregion

                        // The voucher date doubles as posting date. WjMonat is its month counted
                        // from Wj_Beginn, and the calendar month and year are kept as strings.
                        item.BUCHUNGSDATUMTAG = item.BELEGDATUM;
                        item.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, item.BUCHUNGSDATUMTAG);

                        item.KaldenderJahrMonat = DateTime.Parse(item.BUCHUNGSDATUMTAG).Month.ToString();
                        item.KaldenderJahrJahr = DateTime.Parse(item.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out index))
                    {
                        item.BELEGNR = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Seite", out index))
                    {
                        item.BetragVorzeichen = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out index))
                    {
                        item.BETRAG = Convert.ToDouble(csv[index].Replace(@"""", @""));
                        // Seite decides the sign: "Haben" negates and any other value keeps it.
                        // Betrag 100 on Haben gives -100 in BETRAG and BetragHaben; on Soll it
                        // gives 100 in BetragSoll.
                        if (item.BetragVorzeichen == "Haben") item.BETRAG = item.BETRAG * -1;

                        if (item.BETRAG < 0) item.BetragHaben = item.BETRAG;
                        else item.BetragSoll = item.BETRAG;
                    }



                    // Bookings with an amount of zero are dropped before the text and account
                    // checks.
                    if (item.BETRAG == 0) continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out index))
                    {
                        // Semicolons in the text become hyphens. A non-empty second text is
                        // appended after a single space.
                        item.BUCHUNGSTEXT = csv[index].Replace(@"""", @"").Replace(@";", @"-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext2", out index))
                    {
                        if (!string.IsNullOrEmpty(csv[index].Replace(@"""", @"")))
                            item.BUCHUNGSTEXT = item.BUCHUNGSTEXT + " " + csv[index].Replace(@"""", @"").Replace(@";", @"-");
                    }


                    // SortNumber falls back to an empty string when there is no Buchungszaehler
                    // value.
                    item.SortNumber = item.Buchungssatznummer ?? string.Empty;

                    // Bookings touching any of the three Neu_Skr_Sv_* accounts or account 9000 are
                    // dropped. Saldenliste creates its own Saldovortrag bookings against the Sv
                    // accounts. Both KONTO and GEGENKONTO must parse as Int64 here, otherwise the
                    // row goes to ErrorResult.
                    if (Convert.ToInt64(item.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(item.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        continue;
                    if (Convert.ToInt64(item.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(item.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        continue;
                    if (Convert.ToInt64(item.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(item.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        continue;
                    if (Convert.ToInt64(item.KONTO) == 9000 || Convert.ToInt64(item.GEGENKONTO) == 9000)
                        continue;

                    // Every imported booking gets BUCHUNGSSL "4", matching Aufbereitungsart.
                    item.BUCHUNGSSL = "4";


                    ListeEinzelBuchungsSaetze.Add(item);
                }
                catch (Exception ex)
                {
                    if (item.ErrorResult(ex, index4).ToString() == "OK") continue;
                    else return;
                }
            }

            // After the loop, the whole collected list goes to Buchungen_Einzeln_BSL4 in a single
            // call.
            PrepareStammData.Clear();

            // hier wird die Einzelbuchungsmethode aufgerufen                     
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(ListeEinzelBuchungsSaetze, faktoren);


        }
        /// <summary>
        /// Einlesen der Saldenliste
        /// </summary>
        /// <param name="path"></param>
        void Saldenliste(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,    ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the sald2 balance list. Each row becomes a Saldo dated Wj_Ende with
            // Neu_Skr_VerrechnungsKonto as counter account, and is filed by account type into one
            // of three balance lists. A row with an opening balance also produces a Saldovortrag
            // booking dated Wj_Beginn in ListeBuchung.
            List<string[]> PrepareStammData = Faktoren.PrepareData_LF(path, new string[] { "\t" }, encoding);

            var index4 = 0;
            
            foreach (String[] csv in PrepareStammData.Skip(1))
            {
                var item = new Saldo();
                var unterkonto = new Unterkonto();

                index4++;

                try
                {
                    //fügt für jeden Eintrag neue Datensätze hinzu

                    item.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    item.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    item.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out index))
                    {
                        item.AltKonto = csv[index].Replace(@"""", @"");
                        // The old number passes through Int64, so leading zeros go and a
                        // non-numeric number throws to ErrorResult. Any dot suffix from the
                        // mapping is cut off, keeping only the main account.
                        item.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(item.AltKonto).ToString(), faktoren.KrWechselAktiv);
                        var splitKonto = item.KONTO.Split(new char[] { '.' });
                        if (splitKonto.Length > 1)
                        {
                            item.KONTO = splitKonto[0];
                        }
                        // NEU_KontoNummernErweiternKonto receives the numeric main account
                        // together with the raw old number.
                        item.NEU_KontoNummernErweiternKonto(Convert.ToInt64(item.KONTO), item.AltKonto, faktoren);
                    }
                    else continue;

                    //Skip the adding of accounts set on the check-list in the converter
                    bool sp_Konto = false;
                    double outDouble;
                    // Skip-listed old accounts are filtered after the mapping but before anything
                    // is filed.
                    if (double.TryParse(item.AltKonto, out outDouble))
                    {
                        sp_Konto = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(item.AltKonto)).ToString());
                    }
                    else
                        sp_Konto = kontenrahmen_Alt.SkipKonto_Check(item.AltKonto);
                    if (sp_Konto == true) continue;


                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontoname", out index))
                    {
                        item.BEZEICHNUNG = csv[index].Replace(@"""", @"");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kennung", out index))
                    {
                        item.TypKonto = csv[index].Replace(@"""", @"");
                        // The Kennung words map to D, K and S. Any other value stays as read and
                        // later reaches the message box branch.
                        switch (item.TypKonto)
                        {
                            case "Debitor":
                                item.TypKonto = "D";
                                break;
                            case "Kreditor":
                                item.TypKonto = "K";
                                break;
                            case "Sachkonto":
                                item.TypKonto = "S";
                                break;
                            default:
                                break;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EBSoll", out index))
                    {
                        item.EbSoll = Convert.ToDouble(csv[index].Replace(@"""", @""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EBHaben", out index))
                    {
                        item.EbHaben = Convert.ToDouble(csv[index].Replace(@"""", @""));
                    }

                    // The opening balance is debit minus credit, rounded to cents: EbSoll 1500.50
                    // and EbHaben 200.25 give 1300.25.
                    item.EbSaldo = Math.Round(item.EbSoll - item.EbHaben, 2);

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("SummeSoll", out index))
                    {
                        item.JvkzSoll = Convert.ToDouble(csv[index].Replace(@"""", @""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("SummeHaben", out index))
                    {
                        item.JvkZHaben = Convert.ToDouble(csv[index].Replace(@"""", @""));
                    }

                    // JahrBewegung is the year's debit minus credit turnover. EndSaldo adds it to
                    // the opening balance, so with JahrBewegung -300.25 the example above ends at
                    // 1000.00.
                    item.JahrBewegung = Math.Round(item.JvkzSoll - item.JvkZHaben, 2);

                    // SaldoLetzterMonat gets the raw turnover totals and faktoren. It is called
                    // before the zero check, so it also runs for rows dropped just below.
                    item.SaldoLetzterMonat(item.JvkzSoll, item.JvkZHaben, faktoren);

                    item.EndSaldo = Math.Round(item.EbSaldo + item.JahrBewegung, 2);

                    // Rows whose three values are all zero are skipped entirely, so they produce
                    // neither a balance nor a Saldovortrag booking.
                    if (item.EbSaldo == 0 &&
                        item.JahrBewegung == 0 &&
                        item.EndSaldo == 0)
                        continue;
                        

                    // An unknown type shows a message box for that row but is not skipped, so the
                    // code below still runs for it.
                    if (item.TypKonto == "S")
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(item);
                    else if (item.TypKonto == "D")
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(item);
                    else if (item.TypKonto == "K")
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(item);
                    else
                        System.Windows.Forms.MessageBox.Show("Konto der Saldenliste ist keinem Bereich zugeordnet");

                    // Only a non-zero opening balance yields a booking. The booking is dated
                    // Wj_Beginn in fiscal month 1 and carries BELEGNR "SV", BUCHUNGSSL "7" and the
                    // signed EbSaldo as amount. Its counter account is the Sv account matching the
                    // type; for an unknown type GEGENKONTO is left unset.
                    if (item.EbSaldo != 0)
                    {
                        var buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto = item.AltKonto;
                        buchung.KONTO = item.KONTO;

                        //skip balances of wrong account range to varly balances books
                        double AltKontoDouble;
                        if (double.TryParse(buchung.AltKonto, out AltKontoDouble))
                        {
                            sp_Konto = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(buchung.AltKonto)).ToString());
                        }
                        else
                            sp_Konto = kontenrahmen_Alt.SkipKonto_Check(item.AltKonto);
                        if (sp_Konto == true) continue;

                        buchung.BELEGNR = "SV";
                        if (item.TypKonto == "S")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();

                        }
                        else if (item.TypKonto == "D")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (item.TypKonto == "K")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG = item.EbSaldo;
                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                        // The booking goes straight into ListeBuchung, not through
                        // Buchungen_Einzeln_BSL4.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }


                }
                catch (Exception ex)
                {
                    // As in the other readers, OK continues with the next row and any other answer
                    // ends reading, which also skips the final sorts.
                    if (item.ErrorResult(ex, index4).ToString() == "OK") continue;
                    else return;
                }
            }

            PrepareStammData.Clear();

            // The three final sorts are not wrapped, so a non-numeric KONTO throws out of
            // Saldenliste after all rows have been filed.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
