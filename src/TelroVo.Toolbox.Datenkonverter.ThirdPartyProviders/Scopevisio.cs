/*
 * Reads a semicolon-separated accounting export and turns it into the converter's account,
 * personal-account and posting objects. CanConvert and SetControls let the host choose this
 * provider. MandantenstammAusWirtschaftsjahr reads the company file and derives account-number
 * lengths from the chart of accounts and the customer and supplier files. DatenEinlesen then
 * locates the files under the import path and calls Sachkonten, Debitoren, Kreditoren and
 * Buchungen in that order. All readers share the encoding property and the Faktoren and
 * Kontenrahmen objects passed in; accepted rows land in the ThirdPartyProvidersImport instance,
 * and rejected rows go to hint lists reached through that type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;
using System.Data.SqlTypes;
using System.Collections;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider with mostly fixed property answers for the host's option
    /// screen, plus the reading and conversion methods below; the only state kept between calls is
    /// the encoding property and the three settable flags.
    /// </summary>
    internal class Scopevisio : IThirdPartyProvider
    {
        #region Variables
        /// <summary>
        /// Code page 1252 (Windows Western European) is used by every ReadAllLines and PrepareData
        /// call in this class, so changing it changes how all export files are decoded, including
        /// accented characters in names and texts.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        #endregion Variables

        #region Properties
        /// <summary>
        /// Constant processing mode reported to the host; it never depends on the files read.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }

        #region Mandantenstamm

        /// <summary>
        /// Plain settable flags with no logic in this class; whatever the host writes is returned
        /// unchanged.
        /// </summary>
        public bool Automatically { get; set; } 
        public bool cbx_Aufbereitung_Enabled { get; set; } 
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Both always false, so neither controlling nor tax-key handling is offered for this
        /// provider.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        #endregion Mandantenstamm
        #region Frame_FibuBestandteile

        /// <summary>
        /// Enabled/Checked pairs for the ledger parts: fixed assets, open-item lists and balance
        /// lists are off and locked; postings, customers, general ledger, suppliers and accounts
        /// are on and can be changed; the client part is on but locked.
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
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        #endregion Frame_FibuBestandteile

        #region Path_FilesToZip

        /// <summary>
        /// No documents are prepared for packing by this provider.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        #endregion Path_FilesToZip

        #region Kontenrahmeneinstellungen

        /// <summary>
        /// Free fields are reported as off, while the standard account skipping flag is reported as
        /// on.
        /// </summary>
        public bool FreieFelder { get { return false; } }

        public bool skipKonten_Standard { get { return true; } }

        #endregion Kontenrahmeneinstellungen
        #region Kontennummern

        /// <summary>
        /// Account-number prefixes are switched off entirely: both prefix modes are unchecked and
        /// locked.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }

        #region Praefix_Chk_Ersetzen_

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        #endregion Praefix_Chk_Ersetzen_

        /// <summary>
        /// Both prefix values are always 0, because Convert.ToInt32 of the integer 0 returns 0.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return Convert.ToInt32(0); } }
        public int Praefix_Txt_Kreditoren_Value { get { return Convert.ToInt32(0); } }

        #endregion Kontennummern

        /// <summary>
        /// Object.ToString is not overridden in this class, so this yields the full
        /// namespace-qualified type name; callers below take its last dot-separated segment as the
        /// bare provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #endregion Properties

        #region Functions

        /// <summary>
        /// Returns true only when all five required export files are among the given paths; any
        /// other files are ignored and a file listed twice does no harm.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {

            string FirmenDatei = "firma.txt";
            string KontenplanDatei = "kontenplan.txt";
            string DebitorenDatei = "debitoren.txt";
            string KreditorenDatei = "kreditoren.txt";
            string BuchungsDatei = "sachkontenblaetter.txt";

            bool KontenplanChecked = false;
            bool FirmaDateiChecked = false;

            bool DebitorenChecked = false;
            bool KreditorenChecked = false;
            bool BuchungsDateiChecked = false;

            // Only the last path segment is compared, so the folder a file sits in does not
            // matter.
            foreach (string Info in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(Info);

                // Names are lower-cased before the comparison, so Firma.TXT matches firma.txt as
                // well.
                if (fi.Name.ToLower().Equals(FirmenDatei)) FirmaDateiChecked = true;
                if (fi.Name.ToLower().Equals(BuchungsDatei)) BuchungsDateiChecked = true;
                if (fi.Name.ToLower().Equals(KontenplanDatei)) KontenplanChecked = true;
                if (fi.Name.ToLower().Equals(DebitorenDatei)) DebitorenChecked = true;
                if (fi.Name.ToLower().Equals(KreditorenDatei)) KreditorenChecked = true;


            }

            // A single missing file, for example no kreditoren.txt, makes the whole check fail.
            return BuchungsDateiChecked && KontenplanChecked && FirmaDateiChecked && DebitorenChecked && KreditorenChecked;

        }

        /// <summary>
        /// A one-element list holding only this class's short type name, which is what SetControls
        /// compares against.
        /// </summary>
        public List<string> EmbeddedProvider()
        {return new List<string> { this.GetType().Name }; }

        /// <summary>
        /// Returns true only for an exact, case-sensitive match of ProviderName against a name from
        /// EmbeddedProvider; null or any other spelling gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool providerChecked = false;

            var embeddedProvider = EmbeddedProvider();
            foreach (string provider in embeddedProvider)
            {
                if (provider == ProviderName)
                {
                    providerChecked = true;
                    break;
                }
            }

            return providerChecked;

        }

        /// <summary>
        /// Mandantenstamm aus den Dateien auslesen
        /// </summary>
        /// <param name="ProviderName">Fremdanbietername</param>
        /// <param name="PathZeitraum">Aktueller Pfad</param>
        /// <param name="ErkennungArt">Automatisch oder Manuell</param>
        /// <param name="faktoren">Klasse Faktoren</param>
        /// <returns></returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // A single Mandantenstamm object is filled throughout and returned as the only list
            // entry; each early return empties Mandantennummer first, which marks that entry as
            // unusable.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstammListe = new List<Mandantenstamm>();

            FileInfo fi;

            List<string> Lines = new List<string>();

            Mandantenstamm mandantenstamm = new Mandantenstamm();

            //Prüfung Checkbox manuell
            if (ErkennungArt == "manuell") analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else mandantenstamm.Result = true;

            //Checken, ob zu FremdanbieterPath vorhanden sind
            if (!mandantenstamm.Result)
            {
                // Reached only in manual mode when the check left Result false; an OK answer
                // returns the entry with an empty number, any other answer falls through to the
                // dtb_mandant2.csv step at the end.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstammListe.Add(mandantenstamm);
                    return mandantenstammListe;
                }
            }
            else
            {
                /// Prüfung - 2 Dateien vorhanden
                /// wenn mehr als 1 ohne Abfrage melden
                var SourceFileFirma = new List<string>();
                // Searches the whole subtree under PathZeitraum; more than one company file is
                // reported through Error_AnzahlJahre_Result with the file count and ends the
                // method with Result false.
                SourceFileFirma = Directory.EnumerateFiles(PathZeitraum, "Firma.txt", System.IO.SearchOption.AllDirectories).ToList();

                if (SourceFileFirma.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result((SourceFileFirma.Count), NameDerKlasse.Split('.').Last()).ToString();
                    SourceFileFirma.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    // Result is set false here so the caller can tell this return apart from a
                    // successful read.
                    mandantenstamm.Result = false;
                    mandantenstammListe.Add(mandantenstamm);
                    return mandantenstammListe;
                }

                try
                {
                    // Enumerates again instead of reusing SourceFileFirma; after the count check
                    // at most one file matches.
                    foreach (var inputFileFirma in Directory.EnumerateFiles(PathZeitraum, "Firma.txt", System.IO.SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(inputFileFirma);
                        string fiName = fi.Name.ToLower();
                        string inputFile = fi.FullName;

                        try
                        {
                            // Every line is treated as data, with no header skipped, and each line
                            // overwrites the same fields, so if the file has several lines the
                            // last one wins.
                            Lines = System.IO.File.ReadAllLines(inputFile, encoding).ToList();

                            for (int i = 0; i < Lines.Count; i++)
                            {
                                // Field layout: 0 name (also used as short name), 1 VAT ID, 2
                                // chart code, 3 home currency, 7 tax number; a line with fewer
                                // than eight fields throws and the inner catch shows the message,
                                // ending the line loop.
                                var arrLine = Lines[i].Split(';');

                                mandantenstamm.Name1 = arrLine[0].Replace("\"", "");
                                mandantenstamm.Kurzbezeichnung = arrLine[0].Replace("\"", "");
                                mandantenstamm.UstID = arrLine[1].Replace("\"", "");
                                if (!String.IsNullOrEmpty(arrLine[2].Replace("\"", "")))
                                {
                                    int iSKR;
                                    // Quotes and the literal SKR are removed before parsing, so a
                                    // field "SKR04" becomes 04, parses to 4 and is stored as "4"
                                    // with SkrArt angeliefert; if the rest is not an integer, both
                                    // fields stay unset.
                                    if (Int32.TryParse(arrLine[2].Replace("\"", string.Empty).Replace("SKR", string.Empty), out iSKR))
                                    {
                                        mandantenstamm.SKR = iSKR.ToString();
                                        mandantenstamm.SkrArt = "angeliefert";
                                    }
                                }
                                
                                mandantenstamm.Hauswaehrung = arrLine[3].Replace("\"", "");
                                mandantenstamm.SteuerNummer = arrLine[7].Replace("\"", "");

                                // Records the directory that holds the company file and the
                                // provider's short class name taken from NameDerKlasse.
                                mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();

                                
                                // An empty company file skips this loop, and Result then stays
                                // true as set on the automatic or manual path.
                                mandantenstamm.Result = true;

                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }

                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }


                // Length detection runs in one try block with an empty catch: any exception, such
                // as a non-numeric account number in Convert.ToInt64 or a line with too few
                // fields, ends the block without a message and skips the remaining detection
                // steps.
                try
                {
                    var SourceFileKontenplan = new List<string>();
                    var SourceFileDebitoren = new List<string>();
                    var SourceFileKreditoren = new List<string>();

                    List<string> Lines_Kontenplan = new List<string>();
                    List<string> Lines_Sachkontenbuchungen = new List<string>();
                    List<string> Lines_Debitoren = new List<string>();
                    List<string> Lines_Kreditoren = new List<string>();

                    List<int> personenkontenLaengenDebitoren = new List<int>();
                    List<int> personenkontenLaengenKreditoren = new List<int>();
                    List<int> personenkontenLaengenAlle = new List<int>();

                    // Only the first kontenplan.txt found is read; the loops below start at row 1,
                    // so row 0 is never examined.
                    SourceFileKontenplan = Directory.EnumerateFiles(PathZeitraum, "Kontenplan.txt", System.IO.SearchOption.AllDirectories).ToList();
                    if (SourceFileKontenplan.Count > 0)
                    {
                        // Column indexes shared by all searches: posi is the description column,
                        // anfangWert the account-number column.
                        int posi = 1;
                        int anfangWert = 0;

                        string sachkontoTorderelLaenge = string.Empty;
                        string sachkontenRohLaenge = string.Empty;
                        string sachkontenRohLaengeUK = string.Empty;

                        string sachkontoTorderelUnternehmensLaenge = string.Empty;
                        string sachkontenRohUnternehmensLaenge = string.Empty;
                        string sachkontenRohUnternehmensLaengeUK = string.Empty;
                        string sachkontoTorderelUnternehmensLaengeUK = string.Empty;

                        Lines_Kontenplan = System.IO.File.ReadAllLines(SourceFileKontenplan[0], encoding).ToList();

                        //BankKonten
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            // Each search stops at the first row whose lower-cased description
                            // starts with the given prefix; the account number is normalised
                            // through Int64, so 0001200 becomes 1200. If no row matches, the value
                            // stays empty.
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            if (line.ToLower().StartsWith("bank"))
                            {
                                sachkontoTorderelLaenge = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontoTorderelLaenge = Convert.ToString(Convert.ToInt64(sachkontoTorderelLaenge));
                                break;
                            }
                        }
                        //Debitoren
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            // The receivables prefix is matched the same way; like every search
                            // here, each account row is split again for each prefix, so the file
                            // is scanned up to seven times.
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            if (line.ToLower().StartsWith("forderungen aus"))
                            {
                                sachkontenRohLaenge = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontenRohLaenge = Convert.ToString(Convert.ToInt64(sachkontenRohLaenge));
                                break;
                            }
                        }


                        //Transit
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            // The transit result goes into a variable whose name does not match
                            // its prefix; each found number reaches SkrParameter purely by
                            // argument position, so swapping two variables changes which length is
                            // derived.
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            if (line.ToLower().StartsWith("transit"))
                            {
                                sachkontoTorderelUnternehmensLaenge = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontoTorderelUnternehmensLaenge = Convert.ToString(Convert.ToInt64(sachkontoTorderelUnternehmensLaenge));
                                break;
                            }
                        }
                        //Kasse
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            // The cash prefix result is the fourth value passed to SkrParameter.
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            if (line.ToLower().StartsWith("kasse"))
                            {
                                sachkontenRohUnternehmensLaenge = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontenRohUnternehmensLaenge = Convert.ToString(Convert.ToInt64(sachkontenRohUnternehmensLaenge));
                                break;
                            }
                        }
                        //EDV
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            // The prefix edv is tested after lower-casing, so descriptions
                            // starting with EDV or Edv also match.
                            if (line.ToLower().StartsWith("edv"))
                            {
                                sachkontenRohLaengeUK = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontenRohLaengeUK = Convert.ToString(Convert.ToInt64(sachkontenRohLaengeUK));
                                break;
                            }
                        }

                       
                        //Saldenvortrag Sachkonten
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            // This prefix is the longest one; a description starting with other
                            // text before it does not match, because only StartsWith is used.
                            if (line.ToLower().StartsWith("saldenvortrag sachkonten"))
                            {
                                sachkontoTorderelUnternehmensLaengeUK = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontoTorderelUnternehmensLaengeUK = Convert.ToString(Convert.ToInt64(sachkontoTorderelUnternehmensLaengeUK));
                                break;
                            }
                        }
                        
                        //Verbindlichkeiten
                        for (int i = 1; i < Lines_Kontenplan.Count; i++)
                        {
                            var line = Lines_Kontenplan[i].Split(';').ElementAt(posi).Replace("\"", string.Empty);
                            // The payables prefix result is the last value passed to SkrParameter.
                            if (line.ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                sachkontenRohUnternehmensLaengeUK = Lines_Kontenplan[i].Split(';').ElementAt(anfangWert).Replace("\"", string.Empty);
                                sachkontenRohUnternehmensLaengeUK = Convert.ToString(Convert.ToInt64(sachkontenRohUnternehmensLaengeUK));
                                break;
                            }
                        }


                        //SKR Länge aus dem Kontenplan nehmen
                        mandantenstamm.SkrParameter(mandantenstamm, sachkontoTorderelLaenge, sachkontenRohLaenge, sachkontoTorderelUnternehmensLaenge, sachkontenRohUnternehmensLaenge, sachkontenRohLaengeUK, sachkontoTorderelUnternehmensLaengeUK, sachkontenRohUnternehmensLaengeUK);
                        // Art_Laenge_Sachkonten is marked ermittelt only when SkrParameter has
                        // left a non-empty LaengeSachkonten on the entry.
                        if (!String.IsNullOrEmpty(mandantenstamm.LaengeSachkonten)) mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        
                    }

                    // In the customer file, column 1 of every row after the first is the personal
                    // account number; it is normalised through double, so 010001 becomes 10001
                    // with length 5, while a non-numeric value keeps its raw length.
                    SourceFileDebitoren = Directory.EnumerateFiles(PathZeitraum, "Debitoren.txt", System.IO.SearchOption.AllDirectories).ToList();
                    if(SourceFileDebitoren.Count > 0)
                    { 
                        Lines_Debitoren = System.IO.File.ReadAllLines(SourceFileDebitoren[0], encoding).ToList();

                        foreach (string debitor in Lines_Debitoren.Skip(1))
                        {
                            // A row without a second field makes ElementAt throw, which ends the
                            // whole length detection through the empty catch.
                            string personenkonto = debitor.Split(';').ElementAt(1).Replace("\"", string.Empty);
                            double pKonto;
                            if (double.TryParse(personenkonto, out pKonto))  personenkonto = pKonto.ToString();


                            int LaengePersonenkonten  = personenkonto.Length;
                            personenkontenLaengenDebitoren.Add(LaengePersonenkonten);
                            personenkontenLaengenAlle.Add(LaengePersonenkonten);
                        }
                    }

                    // The customer lists are cleared right after use; the supplier pass below uses
                    // its own list.
                    SourceFileDebitoren.Clear();
                    Lines_Debitoren.Clear();


                    // Supplier lengths are collected the same way; every length also goes into the
                    // combined list, so Personen_Laengen receives debtor, creditor and combined
                    // lengths.
                    SourceFileKreditoren = Directory.EnumerateFiles(PathZeitraum, "Kreditoren.txt", System.IO.SearchOption.AllDirectories).ToList();
                    if (SourceFileKreditoren.Count > 0)
                    { 
                        Lines_Kreditoren = System.IO.File.ReadAllLines(SourceFileKreditoren[0], encoding).ToList();
                        foreach (string kreditoren in Lines_Kreditoren.Skip(1))
                        {
                            string personenkonto = kreditoren.Split(';').ElementAt(1).Replace("\"", string.Empty);
                            double pKonto;
                            if (double.TryParse(personenkonto, out pKonto)) personenkonto = pKonto.ToString();

                            int LaengePersonenkonten = personenkonto.Length;
                            personenkontenLaengenKreditoren.Add(LaengePersonenkonten);
                            personenkontenLaengenAlle.Add(LaengePersonenkonten);
                        }
                    }
                    // If Result is false after Personen_Laengen, the entry is returned early with
                    // an empty Mandantennummer and dtb_mandant2.csv is not read.
                    mandantenstamm.Personen_Laengen(mandantenstamm, personenkontenLaengenDebitoren, personenkontenLaengenKreditoren, personenkontenLaengenAlle);
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        mandantenstammListe.Add(mandantenstamm);
                        return mandantenstammListe;
                    }
                    // Art_Laenge_Personenkonten is marked ermittelt only when a non-empty
                    // LaengePersonenkonten was set.
                    if (!String.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten)) mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";

                    personenkontenLaengenDebitoren.Clear();
                    personenkontenLaengenKreditoren.Clear();
                    personenkontenLaengenAlle.Clear();

                    SourceFileDebitoren.Clear();
                    SourceFileKreditoren.Clear();

                    SourceFileKontenplan.Clear();

                    Lines_Debitoren.Clear();
                    Lines_Kreditoren.Clear();
                    Lines_Kontenplan.Clear();

                }
                catch (Exception)
                {
                }
            }

            List<string> SourceFile;
            // Runs on every path that did not return early: a dtb_mandant2.csv anywhere under
            // PathZeitraum is passed to MandantenstammGespeichert together with the entry being
            // built.
            SourceFile = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

            if (SourceFile.Count > 0)
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, SourceFile);

            // The returned list always holds exactly one entry, whichever path was taken.
            mandantenstammListe.Add(mandantenstamm);
            return mandantenstammListe;
        }

        /// <summary>
        /// Finds the import files by name, ignoring case, anywhere under Path_Import and uses
        /// a file only when its Faktoren checkbox is set; if several copies of a file exist, the
        /// last one enumerated supplies the path.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            List<string> listeOriginalBuchungen = new List<string>();
            List<string> listeOriginalSachkontenblaetter = new List<string>();

            string pathSachkonten = string.Empty;
            string pathDebitoren = string.Empty;
            string pathKreditoren = string.Empty;
            string pathBuchungen = string.Empty;
            string pathSachkontenblaetter = string.Empty;

            // Only .txt files are enumerated; every branch ends with continue, so each file is
            // matched against at most one name.
            foreach (var inputFile in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(inputFile);

                if (fi.Name.Equals("Debitoren.txt", StringComparison.OrdinalIgnoreCase))
                {
                    if (faktoren.Chk_Debitoren) pathDebitoren = fi.FullName;
                    continue;
                }
                if (fi.Name.Equals("Kreditoren.txt", StringComparison.OrdinalIgnoreCase))
                {
                    if (faktoren.Chk_Kreditoren) pathKreditoren = fi.FullName;
                    continue;
                }
                if (fi.Name.Equals("Kontenplan.txt", StringComparison.OrdinalIgnoreCase))
                {
                    if (faktoren.Chk_Sachkonten) pathSachkonten = fi.FullName;
                    continue;
                }
                if (fi.Name.Equals("Sachkontenblaetter.txt", StringComparison.OrdinalIgnoreCase))
                {
                    // The posting sheets are read in full here, including their first row, and
                    // handed unchanged to Buchungen; a later copy of the file replaces the lines
                    // of an earlier one.
                    if (faktoren.Chk_Buchungen)
                    {
                        pathSachkontenblaetter = fi.FullName;
                        try
                        {
                            listeOriginalSachkontenblaetter = System.IO.File.ReadAllLines(pathSachkontenblaetter, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Import Sachkontenblätter", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                    }
                    continue;
                }
                if (fi.Name.Equals("Buchungen.txt", StringComparison.OrdinalIgnoreCase))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchungen = fi.FullName;
                        try
                        {
                            var List_Line_In_Text_In_List = new List<string>();
                            // Lines from every Buchungen.txt found are appended to the same list;
                            // row 0 is skipped.
                            List_Line_In_Text_In_List = System.IO.File.ReadAllLines(pathBuchungen, encoding).ToList();

                            for (int j = 1; j < List_Line_In_Text_In_List.Count; j++)
                            {
                                var Sachkontenblaetter_Sachkontonummer = List_Line_In_Text_In_List[j].Split(';').ElementAt(4).Replace("\"", "");

                                // Keeps only rows whose column 4 account times
                                // Multiplikator_Sachkonten exceeds Neu_Skr_Bis_Sachkonten: with
                                // factor 1 and limit 9999, 10000 is kept and 4400 is dropped. A
                                // non-numeric column 4 drops only that row.
                                long buchungenKonto;
                                if (Int64.TryParse(Sachkontenblaetter_Sachkontonummer, out buchungenKonto) && buchungenKonto * faktoren.Multiplikator_Sachkonten  > faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    listeOriginalBuchungen.Add(List_Line_In_Text_In_List[j]);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }

                    continue;
                }
            }
            // Converted in this order: chart of accounts, customers, suppliers, then postings.
            if (!string.IsNullOrEmpty(pathSachkonten))
            {
                Sachkonten(pathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            
            if (!string.IsNullOrEmpty(pathDebitoren))
            {
                Debitoren(pathDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            
            if (!string.IsNullOrEmpty(pathKreditoren))
            {
                Kreditoren(pathKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Postings are converted when a Sachkontenblaetter.txt was found with postings
            // selected; Buchungen then uses the lines from both files, and without a Buchungen.txt
            // the collective accounts stay as they are.
            if (!string.IsNullOrEmpty((pathSachkontenblaetter)))
            {
                Buchungen(listeOriginalSachkontenblaetter, listeOriginalBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Turns each customer row into a Personenkonto of type D: the account is normalised,
        /// mapped through kontenrahmen_Alt, optionally multiplied and range-checked, the master
        /// fields are copied by column position, and the accepted list is finally sorted by numeric
        /// account.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData returns the rows already split at semicolons; Zeile_original counts them
            // from 1 for the error message.
            List<string[]> newLines = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile_original = 0;

            foreach (var values in newLines)
            {

                #region NeueZeileErzeugen

                Zeile_original = Zeile_original + 1;
                Personenkonto StammDebitoren = new Personenkonto();

                try
                {
                    // Every customer record carries the fiscal-year start as its booking date and
                    // the new client number.
                    StammDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    StammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    StammDebitoren.AltKonto = values[1].Replace("\"", "");

                    //Kontonummer wird als Double festgelegt
                    double db_Zahl;
                    // A row whose account is not a number is dropped without notice; a numeric one
                    // is normalised, for example 010001 to 10001.
                    if (double.TryParse(StammDebitoren.AltKonto, out db_Zahl)) StammDebitoren.AltKonto = db_Zahl.ToString();
                    else continue;

                    // The mapped account is checked again: if it is not numeric, the row is marked
                    // Abgelehnt and added to the hint list unless KrWechselAktiv is set, in which
                    // case it is dropped without a hint.
                    StammDebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammDebitoren.AltKonto, faktoren.KrWechselAktiv);

                    //Kontonummer wird als Double festgelegt
                    if (!double.TryParse(StammDebitoren.KONTO, out db_Zahl))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            StammDebitoren.Abgelehnt = true; // = Error
                            // Liste_Hinweis_Konten_Personenkonten is reached through the type
                            // rather than the thirdPartyProvidersImport instance, so it is shared
                            // by all instances and calls.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammDebitoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                            continue;
                    }


                    // The multiplication applies only for a factor above 1; with factor 10,
                    // account 10001 becomes 100010 before the range check.
                    if (faktoren.Multiplikator_Personenkonten > 1) StammDebitoren.KONTO = Convert.ToString(Convert.ToInt64(StammDebitoren.KONTO) * faktoren.Multiplikator_Personenkonten);

                    // Outside the debtor range from Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Debitoren
                    // the user is asked through Error_Multiplizieren: OK records the row as a hint
                    // and goes on, any other answer leaves the method at once, skipping the
                    // remaining rows and the final sort.
                    if (Convert.ToInt64(StammDebitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(StammDebitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (StammDebitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammDebitoren);
                            continue;
                        }
                        else return;
                    }


                    // Customer export columns: 2 name, 3 collective account, 5 VAT ID, 7 credit
                    // limit, 9 tax number, 12 to 14 address, 17 to 19 contact data, 23 to 25 bank
                    // data, 34 customer number; a shorter row throws into the catch.
                    StammDebitoren.KURZBEZ = values[2].Replace("\"", "");
                    StammDebitoren.BEZEICHNUNG = values[2].Replace("\"", "");

                    StammDebitoren.VERDICHTKONTO = values[3].Replace("\"", "");
                    // The collective account is mapped as a general-ledger account, not as a
                    // personal account, and VerdichtungskontoErweitern runs only when the mapping
                    // returns a non-empty value.
                    StammDebitoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(StammDebitoren.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    if (!String.IsNullOrEmpty(StammDebitoren.VERDICHTKONTO)) StammDebitoren.VerdichtungskontoErweitern(Convert.ToInt64(StammDebitoren.VERDICHTKONTO), faktoren);


                    StammDebitoren.USTID = values[5].Replace("\"", "");
                    StammDebitoren.KREDITLIMIT = values[7].Replace("\"", "");
                    StammDebitoren.STEUERNUMMER = values[9].Replace("\"", "");

                    StammDebitoren.PLZ = values[12].Replace("\"", "");
                    StammDebitoren.ORT = values[13].Replace("\"", "");
                    StammDebitoren.STRASSE = values[14].Replace("\"", "");

                    StammDebitoren.TELEFON1 = values[17].Replace("\"", "");
                    StammDebitoren.TELEFAX = values[18].Replace("\"", "");
                    StammDebitoren.EMAIL = values[19].Replace("\"", "");

                    StammDebitoren.IBAN1 = values[23].Replace("\"", "");
                    StammDebitoren.SWIFT1 = values[24].Replace("\"", "");
                    StammDebitoren.BANKNAME1 = values[25].Replace("\"", "");

                    StammDebitoren.KUNDENNUMMER = values[34].Replace("\"", "");

                    StammDebitoren.TypKonto = "D";

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(StammDebitoren);
                }
                catch (Exception ex)
                {
                    // ErrorResult reports the failing row number; OK skips the row, any other
                    // answer aborts the customer import without sorting.
                    if (StammDebitoren.ErrorResult(ex, Zeile_original).ToString() == "OK") continue;
                    else return;
                }

                #endregion NeueZeileErzeugen

            }
            newLines.Clear();

            // Every entry added here passed Convert.ToInt64 in the range check; the list is
            // replaced by a new list in ascending numeric order, so 900 sorts before 10001.
            IOrderedEnumerable<Personenkonto> sortedList = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            thirdPartyProvidersImport.ListeStammDebitoren = sortedList.ToList();
        }

        /// <summary>
        /// Same steps as Debitoren for supplier rows, producing type K entries; no credit limit is
        /// read, and from the tax number on each column index is one lower than in Debitoren.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<string[]> newLines = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile_original = 0;

            foreach (var value in newLines)
            {

                #region NeueZeileErzeugen

                Zeile_original = Zeile_original + 1;
                Personenkonto StammKreditoren = new Personenkonto();

                try
                {
                    StammKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    StammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    StammKreditoren.AltKonto = value[1].Replace("\"", "");

                    //Kontonummer wird als Double festgelegt
                    double db_Zahl;
                    // Non-numeric supplier accounts are dropped without notice, exactly as for
                    // customers.
                    if (double.TryParse(StammKreditoren.AltKonto, out db_Zahl))  StammKreditoren.AltKonto = db_Zahl.ToString();
                    else continue;

                    StammKreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammKreditoren.AltKonto, faktoren.KrWechselAktiv);

                    //Kontonummer wird als Double festgelegt
                    if (!double.TryParse(StammKreditoren.KONTO, out db_Zahl))
                    {
                        // With KrWechselAktiv set, a non-numeric mapped account is dropped without
                        // a hint; otherwise it goes to the shared hint list marked Abgelehnt.
                        if (!faktoren.KrWechselAktiv)
                        {
                            StammKreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammKreditoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) continue;
                    }

                    // With a factor above 1 the account is multiplied before the supplier range
                    // check, for example 70001 times 10 gives 700010.
                    if (faktoren.Multiplikator_Personenkonten > 1) StammKreditoren.KONTO = Convert.ToString(Convert.ToInt64(StammKreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);

                    // The range comes from Neu_Skr_Von_Kreditoren and Neu_Skr_Bis_Kreditoren; an
                    // answer other than OK leaves without sorting the list.
                    if (Convert.ToInt64(StammKreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(StammKreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (StammKreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammKreditoren);
                            continue;
                        }
                        else return;
                    }

                    StammKreditoren.KURZBEZ = value[2].Replace("\"", "");
                    StammKreditoren.BEZEICHNUNG = value[2].Replace("\"", "");

                    // As for customers, the collective account goes through the general-ledger
                    // mapping before it is extended.
                    StammKreditoren.VERDICHTKONTO = value[3].Replace("\"", "");
                    StammKreditoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(StammKreditoren.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    if (!String.IsNullOrEmpty(StammKreditoren.VERDICHTKONTO))
                        StammKreditoren.VerdichtungskontoErweitern(Convert.ToInt64(StammKreditoren.VERDICHTKONTO), faktoren);

                    StammKreditoren.USTID = value[5].Replace("\"", "");
                    StammKreditoren.STEUERNUMMER = value[8].Replace("\"", "");

                    StammKreditoren.PLZ = value[11].Replace("\"", "");
                    StammKreditoren.ORT = value[12].Replace("\"", "");
                    StammKreditoren.STRASSE = value[13].Replace("\"", "");

                    StammKreditoren.TELEFON1 = value[16].Replace("\"", "");
                    StammKreditoren.TELEFAX = value[17].Replace("\"", "");
                    StammKreditoren.EMAIL = value[18].Replace("\"", "");

                    StammKreditoren.IBAN1 = value[22].Replace("\"", "");
                    StammKreditoren.SWIFT1 = value[23].Replace("\"", "");
                    StammKreditoren.BANKNAME1 = value[24].Replace("\"", "");

                    StammKreditoren.KUNDENNUMMER = value[33].Replace("\"", "");

                    StammKreditoren.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(StammKreditoren);
                }
                catch (Exception ex)
                {
                    // The error message gets the one-based row counter; OK skips the row, anything
                    // else stops the supplier import.
                    if (StammKreditoren.ErrorResult(ex, Zeile_original).ToString() == "OK") continue;
                    else return;
                }

                #endregion NeueZeileErzeugen

            }
            newLines.Clear();

            IOrderedEnumerable<Personenkonto> sortedList = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));

            thirdPartyProvidersImport.ListeStammKreditoren = sortedList.ToList();

        }

        /// <summary>
        /// Turns chart-of-accounts rows into Sachkonto entries of type S, splits a dotted mapped
        /// number into main account and Unterkonto, and keeps only numbers up to
        /// Neu_Skr_Bis_Sachkonten; both result lists are sorted numerically at the end.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> newLines = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Zeile_original = 0;

            foreach (var value in newLines)
            {

                #region NeueZeileErzeugen

                Zeile_original = Zeile_original + 1;
                Sachkonto StammSachkonten = new Sachkonto();
                // A new Unterkonto is created for every row but stored only when the checks at the
                // end of the row let it through.
                Unterkonto StammUnterkonten = new Unterkonto();
                
                try
                {
                    StammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    StammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Rows whose column 2 is exactly 0 are skipped before any other parsing.
                    if (value[2].Replace("\"", "") == "0")
                        continue;

                    StammSachkonten.AltKonto = value[0].Replace("\"", "");

                    double db_Zahl;
                    // Column 0 holds the account; a non-numeric value drops the row without
                    // notice, and a numeric one is normalised, for example 04400 to 4400.
                    if (double.TryParse(StammSachkonten.AltKonto, out db_Zahl))  StammSachkonten.AltKonto = db_Zahl.ToString();
                    else continue;

                    StammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(StammSachkonten.AltKonto, faktoren.KrWechselAktiv);
 

                    // A non-numeric mapping result is recorded in the shared Sachkonten hint list
                    // unless KrWechselAktiv is set, in which case the row is dropped without a
                    // hint.
                    if (!double.TryParse(StammSachkonten.KONTO, out db_Zahl))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            StammSachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(StammSachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) continue;
                    }

                    // Column 1 supplies both the short name and the full description.
                    StammSachkonten.KURZBEZ = value[1].Replace("\"", "");
                    StammSachkonten.BEZEICHNUNG = value[1].Replace("\"", "");

                    //Unterkonto
                    string[] s = StammSachkonten.KONTO.Split('.');
                    // A mapped number such as 4400.01 splits into main account 4400 and part 01;
                    // the Unterkonto gets the client, fiscal-year start, both parts and the
                    // description, and the main account's names are then cleared.
                    if (s.Length > 1)
                    {
                        StammSachkonten.KONTO = s[0];

                        StammUnterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, s[1], StammSachkonten.BEZEICHNUNG, s[0]);

                        StammSachkonten.KURZBEZ = "";
                        StammSachkonten.BEZEICHNUNG = "";
                    }


                    //Erweiterung Sachkonten
                    if (double.TryParse(StammSachkonten.KONTO, out db_Zahl))
                    {
                        // Sachkonto_Nummern_Erweitern runs only for a numeric KONTO; afterwards
                        // numbers above Neu_Skr_Bis_Sachkonten are dropped, so the
                        // personal-account range never enters the general-ledger list.
                        StammSachkonten.Sachkonto_Nummern_Erweitern(StammSachkonten, faktoren);
                    }

                    if (Convert.ToInt64(StammSachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten) continue;

                    StammSachkonten.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(StammSachkonten);

                    // The Unterkonto is added only when its SATZARTUKTO equals UK and its main
                    // account was accepted above.
                    if (StammUnterkonten.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(StammUnterkonten);
                    }
                }
                catch (Exception ex)
                {
                    // OK from ErrorResult skips the row; any other answer leaves before the sort.
                    if (StammSachkonten.ErrorResult(ex, Zeile_original).ToString() == "OK") continue;
                    else return;
                }

                #endregion NeueZeileErzeugen

            }

            newLines.Clear();
            // Sorting runs in its own try: a non-numeric KONTO in either list shows a message, and
            // any list not yet replaced stays unsorted.
            try
            {

                IOrderedEnumerable<Sachkonto> tmpListStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = tmpListStammSachkonten.ToList();


                IOrderedEnumerable<Unterkonto> tmpListStammUntersachkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonten => Convert.ToInt64(StammUnterkonten.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = tmpListStammUntersachkonten.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }


        /// <summary>
        /// Builds one Buchung per posting-sheet line: the fields are parsed, the account may be
        /// replaced using listeOriginalBuchungen, both accounts are mapped and checked, date,
        /// amount and texts are copied and a posting key is chosen; the collected list is then
        /// reversed and handed to Buchungen_Einzeln_BSL4.
        /// </summary>
        private void Buchungen(List<string> listeOriginalSachkontenblaetter, List<string> listeOriginalBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            StringReader l;

            List<Buchung> listBuchungen = new List<Buchung>();

            // The loop starts at index 0, so the file's first row also passes through the parse
            // and the numeric account check.
            for (int i = 0; i < listeOriginalSachkontenblaetter.Count; i++)
            {
                Buchung Sachkontenblaetter = new Buchung();
                Unterkonto Unterkonten = new Unterkonto();

                string[] values;

                try
                {
                    // Each line is parsed on its own with quotes honoured; if that throws, for
                    // example on an unbalanced quote, the line is parsed again with quotes as
                    // ordinary characters, which is why the fields below still strip quote marks.
                    l = new StringReader(listeOriginalSachkontenblaetter[i]);
                    TextFieldParser p = new TextFieldParser(l);
                    p.Delimiters = new[] { ";" }; //1 Zeichen wird getrennt - Escapable
                    p.TextFieldType = FieldType.Delimited;
                    p.HasFieldsEnclosedInQuotes = true;
                    values = p.ReadFields();
                    p.Dispose();

                    l.Dispose();
                    l = null;
                }
                catch (Exception)
                {
                    l = new StringReader(listeOriginalSachkontenblaetter[i]);
                    TextFieldParser p = new TextFieldParser(l);
                    p.Delimiters = new[] { ";" }; //1 Zeichen wird getrennt - Escapable
                    p.TextFieldType = FieldType.Delimited;
                    p.HasFieldsEnclosedInQuotes = false;
                    values = p.ReadFields();
                    p.Dispose();

                    l.Dispose();
                    l = null;
                }

                #region NeueZeileErzeugen
                try
                {
                    Sachkontenblaetter.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 2 is the document number, used as sort number and later as BELEGNR;
                    // only when ZalvoVo matches the one literal name checked is it also copied
                    // to BELEGNR2.
                    Sachkontenblaetter.SortNumber = values[2].Replace("\"", "");

                    if (faktoren.ZalvoVo.ToLower() == "addison")
                        Sachkontenblaetter.BELEGNR2 = Sachkontenblaetter.SortNumber;

                   
                    Sachkontenblaetter.BUCHUNGSKREIS = 0;

                    // Column 18 is the posting-record number that links a line to column 39 of the
                    // rows kept from Buchungen.txt.
                    Sachkontenblaetter.Buchungssatznummer = values[18].Replace("\"", "");

                    Sachkontenblaetter.AltKonto = values[0].Replace("\"", "");

                    

                    //Kontonummer wird als Double festgelegt
                    double db_Zahl;
                    
                    // For the four listed account numbers, the account is replaced by column 4 of
                    // the first kept Buchungen.txt row whose column 39 equals this record number;
                    // with no match the listed number stays. The search is linear, one pass per
                    // such line.
                    if (Sachkontenblaetter.AltKonto == "1400" || Sachkontenblaetter.AltKonto == "1401" || Sachkontenblaetter.AltKonto == "1600" || Sachkontenblaetter.AltKonto == "1601")
                    {
                        for (int j = 0; j < listeOriginalBuchungen.Count; j++)
                        {
                            if (Sachkontenblaetter.Buchungssatznummer == listeOriginalBuchungen[j].Split(';').ElementAt(39).Replace("\"", ""))
                            {
                                Sachkontenblaetter.AltKonto = listeOriginalBuchungen[j].Split(';').ElementAt(4).Replace("\"", "");
                                break;
                            }
                        }
                    }


                    // A non-numeric account drops the line without notice; otherwise it is
                    // normalised, for example 01200 to 1200.
                    if (double.TryParse(Sachkontenblaetter.AltKonto, out db_Zahl))
                    {
                        Sachkontenblaetter.AltKonto = db_Zahl.ToString();
                    }
                    else continue;


                    bool acb;
                    double dbAltKonto;
                    // Numeric accounts reach SkipKonto_Check in their Int64 text form; a true
                    // result drops the line before any mapping.
                    if (double.TryParse(Sachkontenblaetter.AltKonto, out dbAltKonto))
                    {
                        acb = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Sachkontenblaetter.AltKonto).ToString()); //vormals sachkonten...
                    }
                    else
                    {
                        acb = kontenrahmen_Alt.SkipKonto_Check(Sachkontenblaetter.AltKonto);//vormals sachkonten...
                    }
                    if (acb) continue;

                    // If the posting is marked Abgelehnt after Ermitteln_Konto, it goes to the
                    // shared posting hint list and is not converted.
                    Sachkontenblaetter.KONTO = Sachkontenblaetter.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonten).ToString();

                    if (Sachkontenblaetter.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Sachkontenblaetter);
                        continue;
                    }

                    // The contra account in column 3 goes through the same normalise, map and
                    // reject steps, using the same Unterkonto object.
                    Sachkontenblaetter.AltGegenkonto = values[3].Replace("\"", "");
                    //Kontonummer wird als Double festgelegt

                    if (double.TryParse(Sachkontenblaetter.AltGegenkonto, out db_Zahl))
                    {
                        Sachkontenblaetter.AltGegenkonto = db_Zahl.ToString();
                    }
                    else continue;

                    Sachkontenblaetter.GEGENKONTO = Sachkontenblaetter.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Unterkonten).ToString();

                    if (Sachkontenblaetter.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Sachkontenblaetter);
                        continue;
                    }

                    // Column 1 supplies both document date and posting date; Convert.ToDateTime
                    // and DateTime.Parse use the current culture, and an unparsable date throws
                    // into the row catch.
                    Sachkontenblaetter.BELEGDATUM = values[1].Replace("\"", "");

                    Sachkontenblaetter.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Sachkontenblaetter.BELEGDATUM), faktoren);

                    // The amount comes from column 9; lines with an amount of exactly zero are
                    // dropped.
                    Sachkontenblaetter.BETRAG = Convert.ToDouble(values[9].Replace("\"", ""));
                    if (Sachkontenblaetter.BETRAG == 0) continue;

                    // Column 14 fills free field 1, with a literal 0 turned into an empty value;
                    // column 13 fills free field 2 unchanged.
                    Sachkontenblaetter.BU_FREIESFELD1 = values[14].Replace("\"", "");
                    if(Sachkontenblaetter.BU_FREIESFELD1 == "0") Sachkontenblaetter.BU_FREIESFELD1 = "";

                    Sachkontenblaetter.BU_FREIESFELD2 = values[13].Replace("\"", "");


                    Sachkontenblaetter.BELEGNR = values[2].Replace("\"", "");

                    // Semicolons in the column 7 text are replaced by hyphens.
                    Sachkontenblaetter.BUCHUNGSTEXT = values[7].Replace("\"", "").Replace(";", "-");
                    Sachkontenblaetter.BUCHUNGSDATUMTAG = values[1].Replace("\"", "");
                    // WjMonat and the calendar month both take the posting date's month unshifted,
                    // so a March date gives 3 for both.
                    Sachkontenblaetter.WjMonat = DateTime.Parse(Sachkontenblaetter.BUCHUNGSDATUMTAG).Month;
                    Sachkontenblaetter.KaldenderJahrMonat = DateTime.Parse(Sachkontenblaetter.BUCHUNGSDATUMTAG).Month.ToString();
                    Sachkontenblaetter.KaldenderJahrJahr = DateTime.Parse(Sachkontenblaetter.BUCHUNGSDATUMTAG).Year.ToString();

                    // Account types are derived from the original numbers, not from the mapped
                    // KONTO and GEGENKONTO.
                    Sachkontenblaetter.KontoTypKontoEinzelbuchung(Convert.ToInt64(Sachkontenblaetter.AltKonto), faktoren); 
                    Sachkontenblaetter.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Sachkontenblaetter.AltGegenkonto), faktoren); 

                    // Posting key 7 is chosen when either mapped account equals Neu_Skr_Sv_Sach,
                    // Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred, and the amount is then also stored as
                    // BetragSaldovortrag; every other line gets key 4. Example: KONTO 9000 with
                    // Neu_Skr_Sv_Sach 9000 gives 7.
                    if (Convert.ToInt64(Sachkontenblaetter.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Sachkontenblaetter.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        Sachkontenblaetter.BUCHUNGSSL = "7";
                        Sachkontenblaetter.BetragSaldovortrag = Sachkontenblaetter.BETRAG;
                    }
                    else if (Convert.ToInt64(Sachkontenblaetter.KONTO) == faktoren.Neu_Skr_Sv_Deb  || Convert.ToInt64(Sachkontenblaetter.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Sachkontenblaetter.BUCHUNGSSL = "7";
                        Sachkontenblaetter.BetragSaldovortrag = Sachkontenblaetter.BETRAG;
                    }
                    else if (Convert.ToInt64(Sachkontenblaetter.KONTO) == faktoren.Neu_Skr_Sv_Kred  || Convert.ToInt64(Sachkontenblaetter.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Sachkontenblaetter.BUCHUNGSSL = "7";
                        Sachkontenblaetter.BetragSaldovortrag = Sachkontenblaetter.BETRAG;
                    }
                    else
                    {
                        Sachkontenblaetter.BUCHUNGSSL = "4";
                    }

                    listBuchungen.Add(Sachkontenblaetter);
                }
                catch (Exception ex)
                {
                    // The error passes i, the zero-based index in listeOriginalSachkontenblaetter,
                    // unlike the one-based counters of the master-data methods; an answer other
                    // than OK returns before the hand-over, so none of the postings are passed on.
                    if (Sachkontenblaetter.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }

                #endregion NeueZeileErzeugen
            }


            // Reverses file order before the hand-over, so the last line read becomes the first
            // posting given to Buchungen_Einzeln_BSL4.
            listBuchungen.Reverse();
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(listBuchungen, faktoren);

        }
        #endregion Functions
    }

}
