/*
 * Reads one accounting program's semicolon-separated CSV exports and turns them into the
 * converter's client, account, booking and balance objects. The exports are the company master,
 * the VAT summary, the journal, the chart of accounts and the totals-and-balances list. CanConvert
 * and SetControls use file names and the provider name to decide whether this class applies.
 * MandantenstammAusWirtschaftsjahr builds the single client record from the company master, the
 * VAT-summary file name and the chart of accounts. DatenEinlesen then finds the files under
 * faktoren.Path_Import and calls Konten, one of two booking readers chosen by
 * faktoren.Aufbereitung_Buchungssatz, and Saldenliste. Each of these appends to the
 * ThirdPartyProvidersImport it is given or to that type's static hint lists, and every file is
 * read through the shared encoding property.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using System.IO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Apart from Automatically, Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding,
    /// every property returns a fixed value, so the options a caller offers for this provider
    /// cannot be changed per instance.
    /// </summary>
    public class BueroEasy : IThirdPartyProvider
    {
        #region Interface-Implementierungen

        #region String-Properties
        /// <summary>
        /// Fixed to "Verrechnungskonto". Buchungen books every journal line against
        /// faktoren.Neu_Skr_VerrechnungsKonto rather than against a counter account read from the
        /// file.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        public bool Automatically { get; set; } = false;

        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }
        #endregion

        #region Bool-Properties

        #region Radiobuttons
        /// <summary>
        /// The only radio-button flag with a setter; it starts as true.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        #endregion

        #region Zusatzleistung Anlagenbuchhaltung
        /// <summary>
        /// Each Zusatzleistung pair reports whether the option may be toggled (Enabled) and its
        /// preset (Checked). DatenEinlesen itself reads the user's choices from the faktoren.Chk_*
        /// flags, not from these getters. Asset accounting is off and locked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }
        #endregion

        #region Zusatzleistung Buchungen

        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }

        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }
        #endregion

        #region Zusatzleistung Debitoren
        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }
        #endregion

        #region Zusatzleistung Finanzbuchführung
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }
        #endregion

        #region Zusatzleistung Kreditoren
        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }
        #endregion

        #region Zusatzleistung Mandantendaten
        /// <summary>
        /// Checked but not Enabled: client data is always shown as selected and cannot be cleared.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }

        public bool chk_Mandant_Checked
        {
            get { return true; }
        }
        #endregion

        #region Zusatzleistung OP-Listen
        /// <summary>
        /// Open-item lists are off and locked, like asset accounting.
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }

        public bool chk_OpListen_Checked
        {
            get { return false; }
        }
        #endregion

        #region Zusatzleistung Sachkonten
        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }

        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }
        #endregion

        #region Zusatzleistung Saldenlisten
        public bool chk_SaldenListen_Enabled
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }
        #endregion

        #region Erkenungs- und Aufbereitungs-Optionen
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        /// <summary>
        /// Buchungen fills BU_FREIESFELD1 from column 6 of each journal row.
        /// </summary>
        public bool FreieFelder
        {
            get { return true; }
        }

        public bool skipKonten_Standard
        {
            get { return true; }
        }
        #endregion

        #region Präfix
        /// <summary>
        /// Prefixes are off and locked, and the two prefix values further down return 0 to match.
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
        #endregion

        #endregion

        #region Enumerationen
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }
        #endregion

        #region Encoding

        /// <summary>
        /// Windows-1252 by default. Faktoren.PrepareData and File.ReadAllLines in this class all
        /// receive this value. The umlaut in the "saldenvorträge" chart lookup and German text in
        /// names and booking texts only decode correctly when the encoding fits the exports.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #endregion

        /// <summary>
        /// Uses object.ToString, which this non-partial class does not override, so the value is
        /// the full type name. The class keeps only the part after the last '.', so
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.BueroEasy" becomes "BueroEasy" for
        /// Mandantenstamm.Provider and Error_AnzahlJahre_Result.
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }
        #endregion

        /// <summary>
        /// Returns true only if the given paths name all five exports. Names are lower-cased and
        /// taken from the file-name part of each path. firmenstamm.csv and kontenplan.csv must
        /// match exactly, while the VAT summary, journal and balance list need only contain their
        /// fragment, so "Journal_2023.csv" counts. An empty sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string _firmenstamm = "firmenstamm.csv";
            bool _blnfirmenstamm = false;

            string _mwsteuerzusammenfassung = "mehrwertsteuerzusammenfassung";
            bool _blnmwsteuerzusammenfassung = false;

            string _journal = "journal";
            bool _blnjournal = false;

            string _kontenplan = "kontenplan.csv";
            bool _blnkontenplan = false;

            string _summensaldenliste = "summensaldenliste";
            bool _blnsummensaldenliste = false;


            bool blnCheckSummensaldenliste = false;
            bool blnCheckKontenplan = false;
            bool blnCheckFirmenstamm = false;
            bool blnCheckMwsteuerzusammenfassung = false;
            bool blnCheckJournal = false;

            // A single file can set several flags, and later files never reset one, so order and
            // duplicates do not matter.
            foreach (var fremdAnbieterInfo in FremdanbieterInfos)
            {
                FileInfo fileInfo = new FileInfo(fremdAnbieterInfo);

                if (fileInfo.Name.ToLower().Equals(_firmenstamm))
                {
                    _blnfirmenstamm = true;
                }
                if (fileInfo.Name.ToLower().Contains(_mwsteuerzusammenfassung))
                {
                    _blnmwsteuerzusammenfassung = true;
                }
                if (fileInfo.Name.ToLower().Contains(_journal))
                {
                    _blnjournal = true;
                }

                if (fileInfo.Name.ToLower().Equals(_kontenplan))
                {
                    _blnkontenplan = true;
                }
                if (fileInfo.Name.ToLower().Contains(_summensaldenliste))
                {
                    _blnsummensaldenliste = true;
                }
            }

            // Copying into the blnCheck* variables does not change the outcome. The result is the
            // AND of all five flags, so one missing export, say kontenplan.csv, makes the whole
            // check false.
            if (_blnfirmenstamm == true)
            {
                blnCheckFirmenstamm = true;
            }
            if (_blnmwsteuerzusammenfassung == true)
            {
                blnCheckMwsteuerzusammenfassung = true;
            }
            if (_blnjournal == true)
            {
                blnCheckJournal = true;
            }
            if (_blnkontenplan == true)
            {
                blnCheckKontenplan = true;
            }
            if (_blnsummensaldenliste == true)
            {
                blnCheckSummensaldenliste = true;
            }

            return blnCheckFirmenstamm && blnCheckMwsteuerzusammenfassung && blnCheckJournal && blnCheckKontenplan && blnCheckSummensaldenliste;
        }

        /// <summary>
        /// A one-element list holding the display name this class answers to; SetControls compares
        /// against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Lexware Buero Easy" };
        }

        /// <summary>
        /// Uses an exact, case-sensitive string comparison. A name that differs only in case or has
        /// trailing spaces returns false, as does null.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool left = false;

            List<string> _embeddedProvider = this.EmbeddedProvider();

            foreach (string currentProvider in _embeddedProvider)
            {
                if (currentProvider == ProviderName)
                {
                    left = true;
                    break;
                }
            }

            return left;
        }        

        /// <summary>
        /// Always returns a list holding exactly one Mandantenstamm. If the manual provider check
        /// fails and its error dialog answers OK, that entry has an empty Mandantennummer and
        /// nothing else is read. If Result is true and at most one firmenstamm.csv exists, the
        /// company master, VAT summary and chart of accounts fill the entry. A failed check not
        /// answered OK skips that reading. Both of these paths then apply a found dtb_mandant2.csv
        /// last.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var newAnalyse = new Analyse();

            var MandantenTMP = new List<Mandantenstamm>();
            
            FileInfo fileinfo;
            string _fileinfofullname;
            List<string> Inhalt_Firmenstamm = new List<string>();

            var newMandant = new Mandantenstamm();

            // Only the exact value "manuell" runs Analyse.FremdanbieterCheckManuell on newMandant.
            // Any other value, including null, sets Result to true and goes straight to reading
            // the files.
            if (ErkennungArt == "manuell")
            {
                newAnalyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, newMandant);
            }
            else
            {
                newMandant.Result = true;
            }           

            // ErrorResult is only consulted when Result is false. An OK answer returns the entry
            // at once with an empty Mandantennummer; any other answer skips the file reading and
            // goes on to the dtb_mandant2.csv step.
            if (newMandant.Result == false)
            {
                if (newAnalyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    newMandant.Mandantennummer = string.Empty;

                    MandantenTMP.Add(newMandant);

                    return MandantenTMP;
                }
            }
            else
            {
                List<string> inhaltDateien = new List<string>();
                // The search is recursive, so several firmenstamm.csv files, for example one per
                // year folder, give a Count above 1. The method then calls
                // Error_AnzahlJahre_Result with that count and returns a failed entry instead of
                // choosing one file.
                inhaltDateien = Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), SearchOption.AllDirectories).ToList();

                if (inhaltDateien.Count > 1)
                {
                    newMandant.Error_AnzahlJahre_Result(inhaltDateien.Count, this.NameDerKlasse.Split('.').Last()).ToString();
                    inhaltDateien.Clear();

                    newMandant.Mandantennummer = string.Empty;
                    newMandant.Result = false;

                    MandantenTMP.Add(newMandant);

                    return MandantenTMP;
                }

                // Errors in the company-master block are reported in a message box and do not stop
                // the VAT-summary and chart steps that follow. Field 2 is split on single spaces
                // and read as street, house number, postcode and town. For example, "Hauptstrasse
                // 5 12345 Musterstadt" gives Strasse "Hauptstrasse 5", Plz "12345" and Ort
                // "Musterstadt". Fewer than four parts throws into that message box.
                try
                {
                    foreach (string currentCSV in Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(currentCSV);

                        string fileinfoname = fileinfo.Name.ToLower();
                        _fileinfofullname = fileinfo.FullName;

                        if (fileinfoname.Contains("firmenstamm.csv"))
                        {
                            Inhalt_Firmenstamm = File.ReadAllLines(_fileinfofullname, encoding).ToList();

                            // Only lines 0 and 1 are used, and line 1 overwrites what line 0 set.
                            // An empty line, such as the one that ends the export, is passed over.
                            for (int Path_i = 0; Path_i < Inhalt_Firmenstamm.Count; Path_i++)
                            {
                                if (Path_i <= 1 && !string.IsNullOrWhiteSpace(Inhalt_Firmenstamm[Path_i]))
                                {
                                    string[] spFileValue = Inhalt_Firmenstamm[Path_i].Split(new char[] { ';' });

                                    // Field 0, with quotes removed, becomes both the short name
                                    // and Name1.
                                    newMandant.Kurzbezeichnung = spFileValue[0].Replace("\"", "");
                                    newMandant.Name1 = spFileValue[0].Replace("\"", "");

                                    string[] adressen;
                                    adressen = spFileValue[2].Replace("\"", "").Split(' ');

                                    newMandant.Strasse = adressen[0] + " " + adressen[1];
                                    newMandant.Plz = adressen[2];
                                    newMandant.Ort = adressen[3];
                                    newMandant.SteuerNummer = spFileValue[3].Replace("\"", "");
                                    newMandant.Telefon1 = spFileValue[4].Replace("\"", "");

                                    // The literal "Kein Kontenrahmen" in field 5 leaves SKR and
                                    // SkrArt untouched. Any other text is stored as SKR with
                                    // SkrArt "angeliefert".
                                    if (spFileValue[5].Replace("\"", "") != "Kein Kontenrahmen")
                                    {
                                        try
                                        {
                                            newMandant.SKR = spFileValue[5].Replace("\"", "");
                                            newMandant.SkrArt = "angeliefert";
                                        }
                                        catch (Exception)
                                            { }                                        
                                    }                                    

                                    // PathOriginalFibu is the folder of the company master, and
                                    // Provider is the short class name, e.g. "BueroEasy".
                                    newMandant.PathOriginalFibu = fileinfo.DirectoryName;
                                    newMandant.Provider = this.NameDerKlasse.Split('.').Last();
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                { MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information); }                

                // Only the first matching VAT summary is used, and only its file name.
                // "MehrwertsteuerZusammenfassung2023.csv" leaves "2023", which yields a financial
                // year from 01.01.2023 to 31.12.2023. Any exception here is caught without a
                // message and leaves the fields as they were.
                try
                {
                    List<string> inhaltMehrsteuerZusammenfassung = new List<string>();
                    List<string> listInhaltMehrsteuerZusammenfassung = new List<string>();

                    inhaltMehrsteuerZusammenfassung = Directory.EnumerateFiles(PathZeitraum, "mehrwertsteuerzusammenfassung*.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if(inhaltMehrsteuerZusammenfassung.Count > 0)
                    {
                        fileinfo = new FileInfo(inhaltMehrsteuerZusammenfassung[0]);

                        newMandant.Jahr = fileinfo.Name.Replace("MehrwertsteuerZusammenfassung", string.Empty).Replace(".csv", string.Empty);

                        // When what remains is not a whole number, e.g. because the name has extra
                        // text, Jahr keeps that text but all eight Wj fields become empty strings.
                        if (Int64.TryParse(newMandant.Jahr, out _))
                        {
                            newMandant.WjBeginnTag = "01";
                            newMandant.WjBeginnMonat = "01";
                            newMandant.WjBeginnJahr = newMandant.Jahr;
                            newMandant.WjBeginn = newMandant.WjBeginnTag + "." + newMandant.WjBeginnMonat + "." + newMandant.WjBeginnJahr;

                            newMandant.WjEndeTag = "31";
                            newMandant.WjEndeMonat = "12";
                            newMandant.WjEndeJahr = newMandant.Jahr;
                            newMandant.WjEnde = newMandant.WjEndeTag + "." + newMandant.WjEndeMonat + "." + newMandant.WjEndeJahr;
                        }
                        else
                        {
                            newMandant.WjBeginnTag = string.Empty;
                            newMandant.WjBeginnMonat = string.Empty;
                            newMandant.WjBeginnJahr = string.Empty;
                            newMandant.WjBeginn = string.Empty;

                            newMandant.WjEndeTag = string.Empty;
                            newMandant.WjEndeMonat = string.Empty;
                            newMandant.WjEndeJahr = string.Empty;
                            newMandant.WjEnde = string.Empty;
                        }
                    }
                  
                }
                catch (Exception)
                { }

                // For each of seven description prefixes, the chart is scanned from the top. The
                // first row whose column 1, unquoted and lower-cased, starts with the prefix
                // supplies column 4 as the account number. That number is normalised through
                // Int64, so "01800" becomes "1800", and a prefix with no match leaves its value
                // empty. Any exception ends the whole block before SkrParameter, such as a
                // non-numeric column 4 or a row with fewer than two fields (an empty line splits
                // into one).
                try
                {
                    List<string> inhaltKontenplan = new List<string>();
                    List<string> kontenplanAllLigne = new List<string>();

                    inhaltKontenplan = Directory.EnumerateFiles(PathZeitraum, "kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (inhaltKontenplan.Count > 0)
                    {
                        string conBank = string.Empty;
                        string conForderungen = string.Empty;
                        string conGeldtransit = string.Empty;
                        string conKasse = string.Empty;
                        string conEdv = string.Empty;
                        string conSaldenvortraege = string.Empty;
                        var conVerbindlichkeiten = string.Empty;

                        kontenplanAllLigne = File.ReadAllLines(inhaltKontenplan[0], encoding).ToList();

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            // This is a prefix match, not equality: a description like "Bank 1" or
                            // "Bankkonto" matches, and only the first such row counts.
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                conBank = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conBank = Convert.ToString(Convert.ToInt64(conBank));
                                break;
                            }
                        }

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen"))
                            {
                                conForderungen = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conForderungen = Convert.ToString(Convert.ToInt64(conForderungen));
                                break;
                            }
                        }

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                conGeldtransit = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conGeldtransit = Convert.ToString(Convert.ToInt64(conGeldtransit));
                                break;
                            }
                        }

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                conKasse = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conKasse = Convert.ToString(Convert.ToInt64(conKasse));
                                break;
                            }
                        }

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                conEdv = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conEdv = Convert.ToString(Convert.ToInt64(conEdv));
                                break;
                            }
                        }

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            // The search text contains "ä", so it matches only if the chosen
                            // encoding decoded the file's umlauts.
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge"))
                            {
                                conSaldenvortraege = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conSaldenvortraege = Convert.ToString(Convert.ToInt64(conSaldenvortraege));
                                break;
                            }
                        }

                        for (int znr = 0; znr < kontenplanAllLigne.Count; znr++)
                        {
                            if (kontenplanAllLigne[znr].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten"))
                            {
                                conVerbindlichkeiten = kontenplanAllLigne[znr].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                conVerbindlichkeiten = Convert.ToString(Convert.ToInt64(conVerbindlichkeiten));
                                break;
                            }
                        }

                        // The seven numbers, each possibly empty, are handed to SkrParameter
                        // together with the client itself.
                        newMandant.SkrParameter(newMandant, conBank, conForderungen, conGeldtransit, conKasse, conEdv, conSaldenvortraege, conVerbindlichkeiten);

                        // Personal accounts are set one digit longer than LaengeSachkonten, e.g.
                        // "4" gives LaengePersonenkonten "5". A non-numeric length throws into the
                        // catch below, which shows nothing.
                        if (!string.IsNullOrEmpty(newMandant.LaengeSachkonten))
                        {
                            newMandant.LaengePersonenkonten = Convert.ToString((Convert.ToInt32(newMandant.LaengeSachkonten) + 1));

                            newMandant.Art_Laenge_Sachkonten = "ermittelt";
                            newMandant.Art_Laenge_Personenkonten = "Sachkonten +1";
                        }
                    }

                    inhaltKontenplan.Clear();
                    kontenplanAllLigne.Clear();
                }
                catch (Exception)
                { }
            }

            // Runs on every path that reaches here, including a failed manual check not answered
            // OK. A found dtb_mandant2.csv is applied after all export values, and
            // MandantenstammGespeichert receives the whole list of matches.
            List<string> mandantTMP = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            if (mandantTMP.Count > 0)
            {
                newMandant.MandantenstammGespeichert(newMandant, mandantTMP);
            }

            MandantenTMP.Add(newMandant);

            return MandantenTMP;
        }        

        /// <summary>
        /// The lower-cased file name decides each file's role. Because of the else-if order, a name
        /// containing both "kontenplan" and "journal" counts only as chart of accounts. When
        /// several files match one role, the last one enumerated wins. A path is kept only if its
        /// matching faktoren.Chk_* option is on, so an unchecked option leaves that reader
        /// uncalled.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo _fileInfo;
            string _Path_Konten = string.Empty;
            string _Path_Buchungen = string.Empty;
            string _Path_SaldenListe = string.Empty;

            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                _fileInfo = new FileInfo(file);

                string _filenameLower = _fileInfo.Name.ToLower();

                if (_filenameLower.Contains("kontenplan"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        _Path_Konten = _fileInfo.FullName;
                    }
                }
                else if (_filenameLower.Contains("journal"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        _Path_Buchungen = _fileInfo.FullName;
                    }
                }
                else if (_filenameLower.Contains("summensaldenliste"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        _Path_SaldenListe = _fileInfo.FullName;
                    }
                }
            }

            // Konten runs first, then the bookings. Mode 0 reads the journal, mode 1 derives
            // bookings from the balance list, and any other mode creates none.
            if (!string.IsNullOrEmpty(_Path_Konten))
            {
                Konten(_Path_Konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(_Path_Buchungen))
                {
                    Buchungen(_Path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(_Path_SaldenListe))
                {
                    Buchungen_Saldenliste(_Path_SaldenListe, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }


            // Saldenliste runs in both modes but only writes SV_ bookings in mode 0, while
            // Buchungen_Saldenliste writes EbSaldo bookings in mode 1, so these are not booked
            // twice. _Path_SaldenListe is only set when Chk_Saldenlisten is on, so this error box
            // also appears when that option is off.
            if (!string.IsNullOrEmpty(_Path_SaldenListe))
            {
                Saldenliste(_Path_SaldenListe, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

        }

        #region Passed
        /// <summary>
        /// Reads the chart of accounts into general-ledger, sub-account, debtor and creditor master
        /// lists, with column 0 holding "number · name" and column 1 the description. Rows whose
        /// converted number is not numeric are recorded as hints, or skipped when a chart change is
        /// active. A range dialog or error dialog not answered OK ends the method before the final
        /// sorting.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inhaltDateien = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int nr = 0;

            foreach(string[] spDatei in inhaltDateien)
            {
                nr++;

                Sachkonto neuesSachkonto = new Sachkonto();
                Unterkonto neuesUnterkonto = new Unterkonto();
                Personenkonto newPersonenkonto = new Personenkonto();

                try
                {
                    neuesSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    neuesSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    newPersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;                    
                    newPersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Splits on the middle dot '·' between number and short name. A value without
                    // one has a single part and throws at the KURZBEZ assignment below.
                    string[] KontoAltSpilitt = spDatei[0].Replace("\"", "").Split('·');

                    neuesSachkonto.AltKonto = KontoAltSpilitt[0].TrimEnd() ;

                        double dbl;
                        // A round trip through double removes leading zeros before the chart
                        // conversion, e.g. "0800" becomes "800".
                        if (double.TryParse(neuesSachkonto.AltKonto, out dbl))
                        {
                            neuesSachkonto.AltKonto = dbl.ToString();
                        }

                        neuesSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(neuesSachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric conversion result rejects the row. Without a chart change
                        // the account is marked Abgelehnt and goes to the static hint list; with
                        // one it is skipped without a record.
                        if (!double.TryParse(neuesSachkonto.KONTO, out dbl))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                neuesSachkonto.Abgelehnt = true;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(neuesSachkonto);

                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }                        

                        neuesSachkonto.KURZBEZ = KontoAltSpilitt[1].TrimStart();
                        neuesSachkonto.BEZEICHNUNG = spDatei[1].Replace("\"", "");
                    
                    // A '.' in the converted number marks a sub-account. For example, "1200.1"
                    // keeps 1200 as the account, hands "1" and the description to
                    // UnterkontoSachkontoErmitteln, and clears the account's own names.
                    // Convert.ToInt64 on Mandant_Nummer_Neu throws for a non-numeric client
                    // number.
                    string[] spKonto_Neu = neuesSachkonto.KONTO.Split('.');

                    if (spKonto_Neu.Length > 1)
                    {
                        neuesSachkonto.KONTO = spKonto_Neu[0];
                        neuesUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, spKonto_Neu[1], neuesSachkonto.BEZEICHNUNG, spKonto_Neu[0]);

                        neuesSachkonto.KURZBEZ = "";
                        neuesSachkonto.BEZEICHNUNG = "";
                    }

                    if (double.TryParse(neuesSachkonto.KONTO, out dbl))
                    {
                        neuesSachkonto.Sachkonto_Nummern_Erweitern(neuesSachkonto, faktoren);
                    }

                    // The converted number picks the list: below Neu_Skr_Von_Debitoren is "S",
                    // above Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren is "D",
                    // anything else is "K". For example, with ledger accounts up to 9999, debtors
                    // from 10000 and creditors from 70000, 1200 is "S", 10005 is "D" and 70010 is
                    // "K".
                    if (Convert.ToInt64(neuesSachkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        neuesSachkonto.TypKonto = "S";

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(neuesSachkonto);

                        // Only a sub-account whose SATZARTUKTO is "UK" joins
                        // ListeStammUnterkonten.
                        if (neuesUnterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(neuesUnterkonto);
                        }
                    }
                    else if (Convert.ToInt64(neuesSachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(neuesSachkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        newPersonenkonto.AltKonto = neuesSachkonto.AltKonto;
                            if (double.TryParse(newPersonenkonto.AltKonto, out dbl))
                            {
                                newPersonenkonto.AltKonto = dbl.ToString();
                            }

                            // The debtor number is converted again from the old number, this time
                            // with the personal-account converter. It is multiplied only when the
                            // factor exceeds 1, e.g. 1005 with factor 10 becomes 10050.
                            newPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(newPersonenkonto.AltKonto, faktoren.KrWechselAktiv);

                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                newPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(newPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                        // The result must lie inside the debtor range. If it does not,
                        // Error_Multiplizieren asks the user: OK records a hint and skips the row,
                        // and any other answer leaves Konten at once, unsorted.
                        if (Convert.ToInt64(newPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(newPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (newPersonenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(newPersonenkonto);

                                continue;
                            }
                            else { return; }
                        }

                        // Debtors take both names from column 1; the short name after '·' is not
                        // used for them.
                        newPersonenkonto.KURZBEZ = spDatei[1].Replace("\"", "");
                        newPersonenkonto.BEZEICHNUNG = spDatei[1].Replace("\"", "");
                        newPersonenkonto.TypKonto = "D";

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(newPersonenkonto);
                    }
                    else
                    {
                        // Same steps as for debtors, checked against the creditor range.
                        newPersonenkonto.AltKonto = neuesSachkonto.AltKonto;
                            if (double.TryParse(newPersonenkonto.AltKonto, out dbl))
                            {
                                newPersonenkonto.AltKonto = dbl.ToString();
                            }
                            newPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(newPersonenkonto.AltKonto, faktoren.KrWechselAktiv);

                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                newPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(newPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                        if (Convert.ToInt64(newPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(newPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (newPersonenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(newPersonenkonto);

                                continue;
                            }
                            else { return; }
                        }
                        newPersonenkonto.KURZBEZ = spDatei[1].Replace("\"", "");
                        newPersonenkonto.BEZEICHNUNG = spDatei[1].Replace("\"", "");
                        newPersonenkonto.TypKonto = "K";

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(newPersonenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult gets the exception and the 1-based row count nr. OK moves to the
                    // next row; any other answer ends Konten before sorting.
                    if (neuesSachkonto.ErrorResult(ex, nr).ToString() == "OK") { continue; }
                    else return;
                }
            }

            inhaltDateien.Clear();         

            // Each list is sorted by numeric account number, including entries that were added
            // before this call.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads journal rows into bookings against the clearing account. Columns used: 0 entry
        /// number, 1 date, 2 voucher number, 4 text, 5 "account · name", 6 free field, 7 debit, 8
        /// credit. A row is dropped when it has no account, when SkipKonto_Check flags its account,
        /// or when its amount rounds to zero; a rejected account becomes a hint.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inhaltDateien = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int nr = 0;

            foreach (string[] spDatei in inhaltDateien)
            {
                nr++;

                Buchung newBuchung = new Buchung();
                Unterkonto newUnterkonto = new Unterkonto();

                try
                {
                    newBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    newBuchung.Buchungssatznummer = spDatei[0].Replace("\"", "");
                    newBuchung.SortNumber = newBuchung.Buchungssatznummer;
                    newBuchung.BUCHUNGSDATUMTAG = spDatei[1].Replace("\"", "");
                    // The date in column 1 is parsed before the account check, so an unparsable
                    // date raises the error dialog even for a row that would later be dropped.
                    newBuchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, newBuchung.BUCHUNGSDATUMTAG);
                    newBuchung.KaldenderJahrMonat = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                    newBuchung.KaldenderJahrJahr = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                    if (string.IsNullOrWhiteSpace(spDatei[5].Replace("\"", ""))) 
                    { 
                         continue;
                    }

                    string[] KontoAltSpilitt = spDatei[5].Replace("\"", "").Split('·');

                    // Convert.ToInt64 strips leading zeros and throws for a non-numeric account,
                    // which sends the row to the error dialog.
                    newBuchung.AltKonto = Convert.ToInt64(KontoAltSpilitt[0].TrimEnd()).ToString();

                        double dbl;
                        if (double.TryParse(newBuchung.AltKonto, out dbl))
                        {
                            newBuchung.AltKonto = dbl.ToString();
                        }

                        bool skip = false;

                        if (double.TryParse(newBuchung.AltKonto, out dbl))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(newBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(newBuchung.AltKonto);
                        }

                        if (skip) { continue; }

                        // Ermitteln_Konto derives the new account and is handed newUnterkonto.
                        // When it marks the booking Abgelehnt, the booking goes to the static hint
                        // list instead of ListeBuchung.
                        newBuchung.KONTO = newBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, newUnterkonto).ToString();

                        if (newBuchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(newBuchung);

                            continue;
                        }
                    
                    // Dashes in the date become dots before Convert.ToDateTime, so "31-05-2023" is
                    // checked as "31.05.2023".
                    newBuchung.BELEGDATUM = spDatei[1].Replace("\"", "").Replace("-", ".");
                    newBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(newBuchung.BELEGDATUM), faktoren);
                    newBuchung.BELEGNR = spDatei[2].Replace("\"", "");
                    newBuchung.BUCHUNGSTEXT = spDatei[4].Replace("\"", "").Replace(";", "");
                    // The contra account is always the clearing account, stored both as
                    // AltGegenkonto and GEGENKONTO.
                    newBuchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    newBuchung.GEGENKONTO = newBuchung.AltGegenkonto;
                    newBuchung.BU_FREIESFELD1 = spDatei[6].Replace("\"", "");

                    // An empty debit or credit counts as 0.
                    if (string.IsNullOrWhiteSpace(spDatei[7].Replace("\"", "")))
                    {
                        newBuchung.BetragSoll = 0;
                    }
                    else
                    {
                        newBuchung.BetragSoll = Convert.ToDouble(spDatei[7].Replace("\"", ""));
                    }

                    if (string.IsNullOrWhiteSpace(spDatei[8].Replace("\"", "")))
                    {
                        newBuchung.BetragHaben = 0;
                    }
                    else
                    {
                        newBuchung.BetragHaben = Convert.ToDouble(spDatei[8].Replace("\"", ""));
                    }

                    // Debit minus credit, rounded to cents. Debit 119 with an empty credit gives
                    // 119, the reverse gives -119, and equal values give 0, which skips the row.
                    newBuchung.BETRAG = Math.Round((newBuchung.BetragSoll - newBuchung.BetragHaben), 2);

                    if (newBuchung.BETRAG == 0) { continue; }

                    // The old number scaled by Multiplikator_Personenkonten sets the type. For
                    // example, 1005 with factor 10 gives 10050, which is "D" inside the debtor
                    // range, "K" inside the creditor range and "S" otherwise.
                    var personenkontoNr = Convert.ToInt64(newBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten;

                    if (personenkontoNr >= faktoren.Neu_Skr_Von_Debitoren & personenkontoNr <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        newBuchung.TypKonto = "D";
                    }
                    else if (personenkontoNr >= faktoren.Neu_Skr_Von_Kreditoren & personenkontoNr <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        newBuchung.TypKonto = "K";
                    }
                    else
                    {
                        newBuchung.TypKonto = "S";
                    }

                    // KontenblattGegenkonto receives the clearing account and the signed amount
                    // before the booking is stored.
                    newBuchung.KontenblattGegenkonto(Convert.ToInt64(newBuchung.AltGegenkonto), newBuchung.BETRAG, faktoren);

                    thirdPartyProvidersImport.ListeBuchung.Add(newBuchung);
                }
                catch (Exception ex)
                {
                    if (newBuchung.ErrorResult(ex, nr).ToString() == "OK") { continue; }
                    else return;
                }
            }
            inhaltDateien.Clear();
        }

        /// <summary>
        /// Derives bookings from the balance list instead of a journal. Column 0 holds "number ·
        /// name", column 1 EbSaldo, column 2 JvkzSoll and column 3 JvkZHaben, and each account row
        /// yields up to three bookings. The EbSaldo booking uses BUCHUNGSSL "7" in month 1 against
        /// Neu_Skr_Sv_Sach, _Deb or _Kred. The JvkzSoll and JvkZHaben bookings use BUCHUNGSSL "4"
        /// against the clearing account. For example, 500, 200 and 50 give bookings of 500, 200 and
        /// -50.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inhaltDateien = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int nr = 0;

            foreach (string[] spDatei in inhaltDateien)
            {
                nr++;

                Saldo newSaldo = new Saldo();
                Buchung newBuchung = new Buchung();
                Unterkonto newUnterkonto = new Unterkonto();

                // BUCHUNGSKREIS is 0 for every booking written here.
                int mandant = 0;
                
                string tempAltKonto = string.Empty, tempNeukonto = string.Empty, tempUnterkonto = string.Empty;

                try
                {
                    string[] KontoAltSpilitt = spDatei[0].Replace("\"", "").Split('·');

                    // Rows without '·', such as headings or totals, are skipped.
                    if (KontoAltSpilitt.Length < 2)
                    { continue; }

                    newBuchung.AltKonto = Convert.ToInt64(KontoAltSpilitt[0].TrimEnd()).ToString();
                        
                        double dbl;
                        if (double.TryParse(newBuchung.AltKonto, out dbl))
                        {
                            newBuchung.AltKonto = dbl.ToString();
                        }

                        bool skip = false;

                        if(double.TryParse(newBuchung.AltKonto, out dbl))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(newBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(newBuchung.AltKonto);
                        }                        

                        if (skip) { continue; }

                        newBuchung.KONTO = newBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, newUnterkonto).ToString();

                        if (newBuchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(newBuchung);

                            continue;
                        }

                   

                    // The account numbers are kept aside because newBuchung is replaced for each
                    // of the three bookings below.
                    tempAltKonto = newBuchung.AltKonto;
                    tempNeukonto = newBuchung.KONTO;
                    tempUnterkonto = newBuchung.UKONTO_KONTO;

                    // Rows whose converted account equals Neu_Skr_Sv_Deb, _Kred or _Sach produce
                    // no bookings at all.
                    if(newBuchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || newBuchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || newBuchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())                    
                    {
                        continue;
                    }

                    newSaldo.EbSaldo = Convert.ToDouble(spDatei[1].Replace("\"", ""));
                    if(newSaldo.EbSaldo != 0)
                    { 
                        newBuchung = new Buchung();
                        newUnterkonto = new Unterkonto();

                        newBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        newBuchung.BUCHUNGSKREIS = mandant;
                        newBuchung.BUCHUNGSSL = "7";
                        newBuchung.AltKonto = tempAltKonto;
                        newBuchung.KONTO = tempNeukonto;
                        newBuchung.UKONTO_KONTO = tempUnterkonto;

                        // The contra account is chosen from the old number, not the converted one.
                        // Scaled by Multiplikator_Sachkonten and at most Neu_Skr_Bis_Sachkonten,
                        // it gets Neu_Skr_Sv_Sach. Scaled by Multiplikator_Personenkonten and
                        // inside the debtor range, it gets Neu_Skr_Sv_Deb; otherwise it gets
                        // Neu_Skr_Sv_Kred.
                        if (Convert.ToInt64(newBuchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            newBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(newBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(newBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            newBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            newBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        
                        newBuchung.BETRAG = newSaldo.EbSaldo;
                        newBuchung.WjMonat = 1;
                        // faktoren.BuchungsMonat dates this booking in financial-year month 1. Its
                        // voucher number is the account plus the month, e.g. "1200_1".
                        newBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(newBuchung.WjMonat)).ToShortDateString();
                        newBuchung.KaldenderJahrMonat = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        newBuchung.KaldenderJahrJahr = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        newBuchung.BELEGDATUM = newBuchung.BUCHUNGSDATUMTAG;
                        newBuchung.BELEGNR = newBuchung.KONTO + "_" + newBuchung.WjMonat.ToString();

                        newBuchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(newBuchung);
                    }

                    newSaldo.JvkzSoll = Convert.ToDouble(spDatei[2].Replace("\"", ""));
                    if(newSaldo.JvkzSoll != 0)
                    {
                        newBuchung = new Buchung();
                        newUnterkonto = new Unterkonto();

                        newBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        newBuchung.BUCHUNGSKREIS = mandant;
                        newBuchung.BUCHUNGSSL = "4";
                        newBuchung.AltKonto = tempAltKonto;
                        newBuchung.KONTO = tempNeukonto;
                        newBuchung.UKONTO_KONTO = tempUnterkonto;
                        newBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        newBuchung.BETRAG = newSaldo.JvkzSoll;

                        // The month for the year totals comes from Saldo_LetzterMonat_WjMonat with
                        // faktoren; newSaldo here only carries the amounts.
                        newBuchung.WjMonat = newSaldo.Saldo_LetzterMonat_WjMonat(newBuchung.WjMonat, faktoren);
                        newBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(newBuchung.WjMonat)).ToShortDateString();
                        newBuchung.KaldenderJahrMonat = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        newBuchung.KaldenderJahrJahr = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        newBuchung.BELEGDATUM = newBuchung.BUCHUNGSDATUMTAG;
                        newBuchung.BELEGNR = newBuchung.KONTO + "_" + newBuchung.WjMonat.ToString();

                        newBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(newBuchung);
                    }

                    newSaldo.JvkZHaben = Convert.ToDouble(spDatei[3].Replace("\"", ""));
                    if(newSaldo.JvkZHaben != 0)
                    {

                        newBuchung = new Buchung();
                        newUnterkonto = new Unterkonto();

                        newBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        newBuchung.BUCHUNGSKREIS = mandant;
                        newBuchung.BUCHUNGSSL = "4"; 
                        newBuchung.AltKonto = tempAltKonto;
                        newBuchung.KONTO = tempNeukonto;
                        newBuchung.UKONTO_KONTO = tempUnterkonto;
                        newBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // JvkZHaben is booked with a negative sign, so the two bookings net to the
                        // year's movement.
                        newBuchung.BETRAG = newSaldo.JvkZHaben * (-1);        

                        newBuchung.WjMonat = newSaldo.Saldo_LetzterMonat_WjMonat(newBuchung.WjMonat, faktoren);
                        newBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(newBuchung.WjMonat)).ToShortDateString();
                        newBuchung.KaldenderJahrMonat = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        newBuchung.KaldenderJahrJahr = DateTime.Parse(newBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        newBuchung.BELEGDATUM = newBuchung.BUCHUNGSDATUMTAG;
                        newBuchung.BELEGNR = newBuchung.KONTO + "_" + newBuchung.WjMonat.ToString();

                        newBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(newBuchung);
                    }
                }
                catch (Exception ex)
                {
                    // OK moves to the next row; any other answer ends the method and keeps the
                    // bookings already added.
                    if (newBuchung.ErrorResult(ex, nr).ToString() == "OK") { continue; }
                    else return;
                }
            }

            inhaltDateien.Clear();
        }

        /// <summary>
        /// Builds a Saldo entry for every account row and, in mode 0, an SV_ booking for each
        /// nonzero EbSaldo. Unlike Konten, it replaces the three balance lists on the import rather
        /// than appending to them. It does so only when the loop completes.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var saldenliste_Sachkonten_TMP = new List<Saldo>();
            var saldenliste_Debitoren_TMP = new List<Saldo>();
            var saldenliste_Kreditoren_TMP = new List<Saldo>();

            List<string[]> inhaltDateien = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int nr = 0;

            foreach (string[] spDatei in inhaltDateien)
            {
                nr++;

                Saldo saldenliste = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto newUnterkonto = new Unterkonto();


                try
                {
                    // Balances are dated at the financial-year end and offset against the clearing
                    // account.
                    saldenliste.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldenliste.MANDANT = faktoren.Mandant_Nummer_Neu;

                    string[] KontoAltSpilitt = spDatei[0].Replace("\"", "").Split('·');

                    if (KontoAltSpilitt.Length < 2)
                    { continue; }

                    saldenliste.AltKonto = Convert.ToInt64(KontoAltSpilitt[0].TrimEnd()).ToString();

                    saldenliste.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldenliste.AltKonto, faktoren.KrWechselAktiv);

                    saldenliste.BEZEICHNUNG = KontoAltSpilitt[1].TrimStart();

                    // Any sub-account part after '.' is dropped for the balance, so "1200.1" is
                    // kept as 1200.
                    string[] spKonto_Neu = saldenliste.KONTO.Split('.');

                    if (spKonto_Neu.Length > 1)
                    {
                        saldenliste.KONTO = spKonto_Neu[0];
                    }
                    saldenliste.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldenliste.KONTO), saldenliste.AltKonto, faktoren);

                    saldenliste.EbSaldo = Convert.ToDouble(spDatei[1].Replace("\"", ""));

                    // The signed EbSaldo is split by side: -300 gives EbHaben 300, 250 gives
                    // EbSoll 250, and the other side is left unset.
                    if(saldenliste.EbSaldo < 0)
                    {
                        saldenliste.EbHaben = saldenliste.EbSaldo * (-1);
                    }
                    else
                    {
                        saldenliste.EbSoll = saldenliste.EbSaldo;
                    }
                    /*Soll Haben */
                    saldenliste.JvkzSoll = Convert.ToDouble(spDatei[2].Replace("\"", ""));
                    saldenliste.JvkZHaben = Convert.ToDouble(spDatei[3].Replace("\"", ""));

                    // JahrBewegung is debit minus credit rounded to cents, e.g. 200 and 50 give
                    // 150. EndSaldo in column 4 is taken as delivered, not recomputed.
                    saldenliste.JahrBewegung = Math.Round((saldenliste.JvkzSoll - saldenliste.JvkZHaben), 2);
                    saldenliste.SaldoLetzterMonat(Convert.ToDouble(spDatei[2].Replace("\"", "")), Convert.ToDouble(spDatei[3].Replace("\"", "")), faktoren);

                    saldenliste.EndSaldo = Convert.ToDouble(spDatei[4].Replace("\"", ""));

                    // The same range rule as in Konten decides which balance list the entry joins.
                    if (Convert.ToInt64(saldenliste.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        saldenliste.TypKonto = "S";
                        saldenliste_Sachkonten_TMP.Add(saldenliste);
                    }
                    else if (Convert.ToInt64(saldenliste.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldenliste.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        saldenliste.TypKonto = "D";
                        saldenliste_Debitoren_TMP.Add(saldenliste);
                    }
                    else
                    {
                        saldenliste.TypKonto = "K";
                        saldenliste_Kreditoren_TMP.Add(saldenliste);
                    }

                    // Only in mode 0; in mode 1 Buchungen_Saldenliste has already written the
                    // EbSaldo bookings.
                    if (saldenliste.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // nr counts every row, skipped ones included. The fifth row therefore
                        // becomes "SV_5" for number, voucher and text, which is unique within one
                        // file.
                        buchung.Buchungssatznummer = "SV_" + nr;
                        buchung.SortNumber = buchung.Buchungssatznummer;
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();



                        buchung.AltKonto = saldenliste.AltKonto;
                        buchung.KONTO = saldenliste.KONTO;

                        // The balance was already added to its list above, so for these accounts
                        // only the booking is skipped.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())
                        {
                            continue;
                        }

                        string[] spKonto_Neu_ = buchung.KONTO.Split('.');

                        if (spKonto_Neu_.Length > 1)
                        {
                            newUnterkonto.UnterkontoBuchungErmitteln(spKonto_Neu_[0], spKonto_Neu_[1]);
                            buchung.UKONTO_KONTO = newUnterkonto.UKTO_KONTONR;
                            buchung.KONTO = newUnterkonto.KONTO;
                        }

                        buchung.BELEGDATUM = faktoren.Wj_Beginn;
                        buchung.BELEGNR = "SV_" + nr;                        
                        buchung.BUCHUNGSTEXT = "SV_" + nr;

                        buchung.BETRAG = saldenliste.EbSaldo;
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BUCHUNGSSL = "7";

                        // Type and contra account follow the account range, pairing "S", "D" and
                        // "K" with Neu_Skr_Sv_Sach, _Deb and _Kred.
                        if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            buchung.TypKonto = "S";
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(saldenliste.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldenliste.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {                            
                            buchung.TypKonto = "D";
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.TypKonto = "K";
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // Any answer other than OK returns before the lists are assigned, so the
                    // import keeps its previous balance lists.
                    if (saldenliste.ErrorResult(ex, nr).ToString() == "OK") { continue; }
                    else return;
                }
            }

            inhaltDateien.Clear();

            // Each list is sorted by numeric account number.
            thirdPartyProvidersImport.ListeSaldenSachkonten = saldenliste_Sachkonten_TMP.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = saldenliste_Debitoren_TMP.OrderBy(d => Convert.ToInt64(d.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = saldenliste_Kreditoren_TMP.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
    }
}
