/*
 * Converts one client's tax-audit export into the import object's master data, balances, postings
 * and fixed-asset records; the export is a folder of semicolon-separated files described by
 * index.xml. CanConvert recognises such a folder by four file names. The two Mandanten methods
 * read the client record from stammdaten.csv, the fiscal year from the Media entries of index.xml
 * and the account-number length from key account descriptions in susa_0.csv. DatenEinlesen finds
 * the files, builds column-name maps from index.xml, derives collective accounts from the journal,
 * then runs the account, posting and fixed-asset passes in that order. The column maps on
 * ThirdPartyProvidersImport and the Dict_Verdichtung field are shared state, so
 * DatenfelderErmitteln and Verdichtungskonten must run before Konten and the posting methods. Row
 * errors open a message box in which OK skips the row and Cancel ends the current pass.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using static TelroVo.Toolbox.Common.Parameter.Faktoren;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. The fixed properties tell the shared conversion dialog which
    /// sections and options to offer, and the methods read and convert the export. Dict_Verdichtung
    /// lives on the instance and is never cleared by this class, so entries from an earlier
    /// DatenEinlesen call on the same instance remain.
    /// </summary>
    public class Eurodata : IThirdPartyProvider
    {
        #region Eigenschaften
        /// <summary>
        /// Maps a personal account number, as text with leading zeros dropped, to the collective
        /// account it was booked against in the same journal group. Verdichtungskonten fills it and
        /// Konten reads it. For each key only the first pair found is kept.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        public bool Automatically { get; set; } = true;
        /// <summary>
        /// Fixed preparation type shown to the caller; the journal path of this class hands its
        /// postings to Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Windows code page 1252; every file read in this class, through ReadAllLines or
        /// PrepareData, is decoded with it.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// Cost-centre and tax-key administration are not offered for this source.
        /// </summary>
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        /// <summary>
        /// The chk_* pairs drive the section checkboxes of the conversion dialog: every section is
        /// enabled and preselected, except client master data, which is preselected but locked, and
        /// open-item lists, which are locked and not selected.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => true;
        public bool chk_Anlagenbuchhaltung_Checked => true;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => true;
        public bool chk_SaldenListen_Checked => true;
        /// <summary>
        /// Offers document linking in the dialog; during conversion the switch actually read is
        /// faktoren.Dokumente_Aufbereiten.
        /// </summary>
        public bool Dokumente_Aufbereiten => true;
        public bool FreieFelder => false;
        public bool skipKonten_Standard => false;
        /// <summary>
        /// Account-number prefixes for debtors and creditors are switched off, with 0 as prefix
        /// value for both.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// object.ToString gives the full type name including the namespace; callers keep only the
        /// part after the last dot as the provider name written onto client records.
        /// </summary>
        public string NameDerKlasse => this.ToString();

        #endregion
        #region Konvertierung

        /// <summary>
        /// Returns true only when the given paths include konto_0.csv, journal2_0.csv, susa_0.csv
        /// and index.xml. Only the file name is compared, lower-cased, so the folder and letter
        /// case do not matter. Example: KONTO_0.CSV, journal2_0.csv, Susa_0.csv and Index.xml give
        /// true; the same list without index.xml gives false. Extra files never change the result.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            #region Dateivergleich
            // The names are compared against lower-cased file names, so these constants must stay
            // lower-case.
            string Dateiname01 = "konto_0.csv";
            string Dateiname02 = "journal2_0.csv";
            string Dateiname03 = "susa_0.csv";
            string DateinameIndex = "index.xml";
            bool Dateipruefung01 = false;
            bool Dateipruefung02 = false;
            bool Dateipruefung03 = false;
            bool DateipruefungIndex = false;

            foreach (var item in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(item);
                if (fi.Name.ToLower().Equals(Dateiname02)) { Dateipruefung02 = true; }
                if (fi.Name.ToLower().Equals(Dateiname01)) { Dateipruefung01 = true; }
                if (fi.Name.ToLower().Equals(Dateiname03)) { Dateipruefung03 = true; }
                if (fi.Name.ToLower().Equals(DateinameIndex)) { DateipruefungIndex = true; }
            }
            // All four flags must be set; with plain bools the single & yields the same result as
            // &&.
            return (Dateipruefung02 & Dateipruefung01 & Dateipruefung03 & DateipruefungIndex);

            #endregion
        }

        /// <summary>
        /// Returns a new list on every call with the three provider names this class accepts;
        /// SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> listEmbeddedProvider = new List<string>
                {
                  "Eurodata"
                , "edRewe-bwa"
                , "Microdat Rodat"
                };
            return listEmbeddedProvider;
        }

        /// <summary>
        /// True when ProviderName equals one of the EmbeddedProvider names exactly, letter case
        /// included. It changes no control; it only reports the match.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool FibuEmbedded = false;

            List<string> listEmbeddedProvider = EmbeddedProvider();
            foreach (var provider in listEmbeddedProvider)
            {
                if (provider == ProviderName)
                {
                    FibuEmbedded = true;
                    break;
                }
            }
            return FibuEmbedded;
        }

        /// <summary>
        /// Builds the client records of one period folder. In manual mode the folder is checked
        /// first; a folder tree with more than one stammdaten.csv is rejected; otherwise each line
        /// of stammdaten.csv becomes a Mandantenstamm with fiscal-year data from index.xml, and
        /// account lengths are then derived from susa_0.csv. A single returned record with empty
        /// Mandantennummer and Result false tells the caller the folder failed.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            // Analyse carries out the manual folder check and the error dialog that follows a
            // failed check.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> listeMandantenstamm = new List<Mandantenstamm>();

            #region Original Verzeichnis - Mandantenstämme aus EUROdata einlesen
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // Only the exact text "manuell" runs the folder check; any other mode treats the
            // folder as valid without checking.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            // After a failed check the answer in the error dialog decides: OK returns one record
            // with empty client number, any other answer skips the else branch and the method ends
            // with an empty list.
            if (mandantenstamm.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    listeMandantenstamm.Add(mandantenstamm);
                    return listeMandantenstamm;
                }
            }
            else
            {
                #region Jahresanzahl im Mandantenstamm überprüfen
                List<string> ordnerMandantenstamm = new List<string>();
                ordnerMandantenstamm = Directory.EnumerateFiles(PathZeitraum, "stammdaten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // More than one stammdaten.csv below the folder means several years or clients
                // were supplied together. Error_AnzahlJahre_Result reports the count, and one
                // record with Result false and empty client number is returned.
                if (ordnerMandantenstamm.Count > 1)
                {
                    string scannen = mandantenstamm.Error_AnzahlJahre_Result(ordnerMandantenstamm.Count, NameDerKlasse.Split('.').Last()).ToString();

                    //Liste zurücksetzen und wichtige Daten für Fehlerausgabe zurückschreiben
                    ordnerMandantenstamm.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    listeMandantenstamm.Add(mandantenstamm);
                    return listeMandantenstamm;
                }
                #endregion

                #region Mandantenstamm einlesen

                try
                {
                    // Every stammdaten.csv found is read; after the check above there is at most
                    // one. An error inside one file is shown and the loop goes on with the next
                    // file, keeping records already added.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "stammdaten.csv", System.IO.SearchOption.AllDirectories))
                    {
                        FileInfo fi = new FileInfo(file);
                        string fiName = fi.Name.ToLower();
                        string fiFullName = fi.FullName;
                        List<string> listeAll = new List<string>();

                        try
                        {
                            listeAll = File.ReadAllLines(fiFullName, encoding).ToList();
                            // Each line is one client record. It is split at every semicolon and
                            // quotes are removed afterwards, so fields must not contain
                            // semicolons. Positions used: 0 name, 1 street, 2 postcode and town, 4
                            // adviser and client number, 6 chart code, 11 tax number, 12 tax
                            // office, 13 taxation type, 14 filing period, 16 VAT ID. A line with
                            // fewer than 17 fields throws and ends the reading of that file.
                            for (int i = 0; i <= listeAll.Count - 1; i++)
                            {
                                string[] tempStamm = listeAll[i].Split(';');
                                mandantenstamm = new Mandantenstamm();
                                mandantenstamm.Name1 = tempStamm[0].Replace("\"", "");
                                mandantenstamm.Kurzbezeichnung = tempStamm[0].Replace("\"", "");
                                mandantenstamm.Strasse = tempStamm[1].Replace("\"", "");

                                // Postcode and town are split at spaces: "12345 Bad Neustadt"
                                // gives Plz "12345" and Ort "Bad Neustadt". A value without any
                                // space gives an empty Ort.
                                string[] tempPLZOrt = tempStamm[2].Replace("\"", "").Split(' ');
                                mandantenstamm.Plz = tempPLZOrt[0];
                                mandantenstamm.Ort = string.Join(" ", tempPLZOrt.Skip(1));

                                #region Mandantennummer
                                // Adviser and client number share one field separated by a space.
                                // Example: "1234 00056" gives Beraternummer "1234" and
                                // Mandantennummer "56", since the Int64 round trip drops leading
                                // zeros. A non-numeric client part becomes an empty string.
                                string[] NumberBeraterMandant = tempStamm[4].Replace("\"", "").Split(' ');
                                mandantenstamm.Beraternummer = NumberBeraterMandant[0];
                                mandantenstamm.Mandantennummer = NumberBeraterMandant[1];

                                if (!long.TryParse(mandantenstamm.Mandantennummer, out long tempMandantennummer))
                                {
                                    mandantenstamm.Mandantennummer = string.Empty;
                                }
                                else
                                {
                                    mandantenstamm.Mandantennummer = Convert.ToInt64(mandantenstamm.Mandantennummer).ToString();
                                }
                                #endregion

                                #region SKR
                                // Source chart codes are reduced to the base chart: 13, 80 and 81
                                // become "3", 40 and 54 become "4"; any other code is kept as
                                // delivered.
                                mandantenstamm.SKR = tempStamm[6].Replace("\"", "");
                                switch (mandantenstamm.SKR)
                                {
                                    case "13":
                                        {
                                            mandantenstamm.SKR = "3";
                                            break;
                                        }
                                    case "40":
                                        {
                                            mandantenstamm.SKR = "4";
                                            break;
                                        }
                                    case "54":
                                        {
                                            mandantenstamm.SKR = "4";
                                            break;
                                        }
                                    case "80":
                                        {
                                            mandantenstamm.SKR = "3";
                                            break;
                                        }
                                    case "81":
                                        {
                                            mandantenstamm.SKR = "3";
                                            break;
                                        }
                                }

                                // Marks the chart as taken from the delivered data.
                                mandantenstamm.SkrArt = "angeliefert";

                                #endregion

                                mandantenstamm.SteuerNummer = tempStamm[11].Replace("\"", "");
                                mandantenstamm.FinanzamtNummer = tempStamm[12].Replace("\"", "");

                                #region Versteuerungsart
                                // Taxation type code: "1" gives "soll", "2" gives "ist", every
                                // other value, empty included, gives "frei".
                                string versteuerungsart = tempStamm[13].Replace("\"", "");

                                if (versteuerungsart == "1")
                                {
                                    mandantenstamm.VersteuerungsArt = "soll";
                                }
                                else if (versteuerungsart == "2")
                                {
                                    mandantenstamm.VersteuerungsArt = "ist";
                                }
                                else
                                {
                                    mandantenstamm.VersteuerungsArt = "frei";
                                } 
                                #endregion
                                #region Versteuerungszeitraum
                                // Filing period code: "0" monthly, "1" quarterly, "2" and empty
                                // both yearly; any other code leaves VersteuerungsZeitraum as it
                                // was.
                                string versteuerungszeitraum = tempStamm[14].Replace("\"", "");

                                if (versteuerungszeitraum == "0")
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "monatlich";
                                }
                                else if (versteuerungszeitraum == "1")
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "quartal";
                                }
                                else if (versteuerungszeitraum == "2")
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "jahr";
                                }
                                else if (versteuerungszeitraum == "")
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "jahr";
                                } 
                                #endregion

                                mandantenstamm.UstID = tempStamm[16].Replace("\"", "");

                                // The folder holding stammdaten.csv becomes the client's source
                                // path; the index.xml search below starts there and includes
                                // subfolders.
                                mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                mandantenstamm.Result = true;

                                #region Jahr
                                // Each index.xml found is read; for every Media element a copy
                                // of the current record gets that period's fiscal-year fields
                                // and is added to the list.
                                foreach (string file2 in Directory.EnumerateFiles(mandantenstamm.PathOriginalFibu, "index.xml", System.IO.SearchOption.AllDirectories))
                                {
                                    fi = new FileInfo(file2);

                                    string OrdnerName = fi.Directory.Name;
                                    List<string> ZeitraumAll = new List<string>();

                                    XmlDocument xmldocument = new XmlDocument();
                                    // A null XmlResolver keeps the loader from fetching any
                                    // external DTD or entity named in the file.
                                    xmldocument.XmlResolver = null;
                                    xmldocument.Load(fi.FullName);

                                    XmlNodeList xNlMedia = xmldocument.DocumentElement.GetElementsByTagName("Media");

                                    for (int r = 0; r < xNlMedia.Count; r++)
                                    {
                                        // Removing every '/' turns closing tags such as </Name>
                                        // into <Name>, so the split on "<Name>" below yields
                                        // element texts as separate pieces; slashes inside texts
                                        // vanish as well.
                                        ZeitraumAll.Add(xNlMedia[r].InnerXml.Replace("/", ""));
                                    }

                                    for (int r = 0; r < ZeitraumAll.Count; r++)
                                    {
                                        // Piece 3 of the split is the text of the second Name
                                        // element inside Media: piece 1 is the first Name's text
                                        // and piece 2 is what lies between the two. After
                                        // "Stammdaten " is removed, the rest is split at spaces
                                        // and hyphens; tokens 1 and 3 must be month abbreviations
                                        // and tokens 2 and 4 years. Example: tokens [x, "Jan.",
                                        // "2020", "Dez.", "2020"] give 01.01.2020 to 31.12.2020.
                                        string TempText001 = ZeitraumAll[r].Split(new string[] { "<Name>" }, StringSplitOptions.None)[3].Replace("Stammdaten ", "");
                                        string[] WirtschaftsjahrWerte = TempText001.Split(new string[] { " ", "-" }, StringSplitOptions.None);

                                        // The fiscal year always starts on day 01; the end day is
                                        // the last day of the end month, e.g. DaysInMonth(2020, 2)
                                        // gives 29 for a February end.
                                        string StartTag = "01";
                                        // Dots are stripped before MonateXml, so "Jan." becomes
                                        // "Jan" and maps to "01"; a month already given as a
                                        // number passes through unchanged and still converts.
                                        string StartMonat = MonateXml(WirtschaftsjahrWerte[1].Replace(" ", "").Replace(".", string.Empty));
                                        string StartJahr = WirtschaftsjahrWerte[2].Replace(" ", "");
                                        string EndeJahr = WirtschaftsjahrWerte[4].Replace(" ", "");
                                        string EndeMonat = MonateXml(WirtschaftsjahrWerte[3].Replace(" ", "").Replace(".", string.Empty));
                                        // End year and end month must be numeric by now, otherwise
                                        // Convert.ToInt32 throws and the catch of this file shows
                                        // the message; records added before stay in the list.
                                        int DivEndeTag = DateTime.DaysInMonth(Convert.ToInt32(EndeJahr), Convert.ToInt32(EndeMonat));

                                        mandantenstamm = MandantenstammKopieren(mandantenstamm);
                                        mandantenstamm.WjBeginnTag = StartTag.ToString();
                                        mandantenstamm.WjBeginnMonat = StartMonat.ToString();
                                        mandantenstamm.WjBeginnJahr = StartJahr.ToString();
                                        mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                        mandantenstamm.WjEndeTag = DivEndeTag.ToString();
                                        mandantenstamm.WjEndeMonat = EndeMonat.ToString();
                                        mandantenstamm.WjEndeJahr = EndeJahr.ToString();
                                        // WjBeginn and WjEnde are day.month.year strings assembled
                                        // from the parts above, e.g. "01.01.2020" and
                                        // "31.12.2020".
                                        mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                        mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                                        listeMandantenstamm.Add(mandantenstamm);
                                    }
                                } 
                                #endregion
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


                #endregion

                #region Suche nach Ersetzung der LängeSachkonten
                // Derives the length of general-ledger account numbers from the chart's key
                // accounts, using the first susa_0.csv below the folder. Each search takes the
                // first row whose description (column 1, quotes removed, lower-cased) starts with
                // the given text and reads the account number from column 0. This block works on
                // every record the loop above added, and any error in it is swallowed,
                // leaving the lengths as they were.
                try
                {
                    //FÜR JEDE DATEI - für das Beispiel wurde nur die susa_0.csv genommen
                    List<string> SuchDatei = new List<string>();
                    List<string> SuchAll = new List<string>();
                    string Bank = string.Empty;
                    string FuLuL = string.Empty;
                    string Geldtransit = string.Empty;
                    string Kasse = string.Empty;
                    string SV = string.Empty;
                    string AE = string.Empty;
                    string Anlagenabgang = string.Empty;

                    SuchDatei = Directory.EnumerateFiles(PathZeitraum, "susa_0.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    // Without a susa_0.csv nothing below runs and this method sets no account
                    // lengths.
                    if (SuchDatei.Count > 0)
                    {
                        SuchAll = File.ReadAllLines(SuchDatei[0], encoding).ToList();

                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            // A non-numeric number stops the search and leaves the raw text in
                            // Bank; a numeric one is normalised through double and Int64, e.g.
                            // "01200" becomes "1200". The six searches that follow work the same
                            // way.
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(Bank, out double temp))
                                {
                                    break;
                                }
                                Bank = temp.ToString();
                                Bank = Convert.ToString(Convert.ToInt64(Bank));
                                break;
                            }
                        }
                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lieferungen und leistungen"))
                            {
                                FuLuL = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(FuLuL, out double temp))
                                {
                                    break;
                                }
                                FuLuL = temp.ToString();
                                FuLuL = Convert.ToString(Convert.ToInt64(FuLuL));
                                break;
                            }
                        }

                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Geldtransit = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(Geldtransit, out double temp))
                                {
                                    break;
                                }
                                Geldtransit = temp.ToString();
                                Geldtransit = Convert.ToString(Convert.ToInt64(Geldtransit));
                                break;
                            }
                        }

                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kasse = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(Kasse, out double temp))
                                {
                                    break;
                                }
                                Kasse = temp.ToString();
                                Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                break;
                            }
                        }

                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            // Unlike the other searches, this one requires the whole description
                            // to equal "saldenvorträge".
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("saldenvorträge"))
                            {
                                SV = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(SV, out double temp))
                                {
                                    break;
                                }
                                SV = temp.ToString();
                                SV = Convert.ToString(Convert.ToInt64(SV));
                                break;
                            }
                        }

                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                AE = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(AE, out double temp))
                                {
                                    break;
                                }
                                AE = temp.ToString();
                                AE = Convert.ToString(Convert.ToInt64(AE));
                                break;
                            }
                        }

                        // The number found for trade payables is kept in Anlagenabgang and passed
                        // as the last argument of SkrParameter.
                        for (int r = 0; r < SuchAll.Count; r++)
                        {
                            if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                            {
                                Anlagenabgang = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (!Double.TryParse(Anlagenabgang, out double temp))
                                {
                                    break;
                                }
                                Anlagenabgang = temp.ToString();
                                Anlagenabgang = Convert.ToString(Convert.ToInt64(Anlagenabgang));
                                break;
                            }
                        }

                        #region SKR
                        //SKR-Parameter -Dictionary laden
                        foreach (Mandantenstamm eintrag in listeMandantenstamm)
                        {
                            mandantenstamm = eintrag;
                        mandantenstamm.SkrParameter(mandantenstamm, Bank, FuLuL, Geldtransit, Kasse, AE, SV, Anlagenabgang);

                        #region Längen Sachkonten & Personenkonten
                        // After SkrParameter has run, a numeric LaengeSachkonten is marked as
                        // derived and personal accounts get one digit more; lengths below 4 are
                        // raised to 4 and 5. Examples: "4" gives 4 and 5, "6" gives 6 and 7, "3"
                        // gives 4 and 5.
                        if (double.TryParse(mandantenstamm.LaengeSachkonten, out double result))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                            mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";

                            if (Convert.ToInt32(mandantenstamm.LaengeSachkonten) < 4)
                            {
                                mandantenstamm.LaengeSachkonten = "4";
                                mandantenstamm.LaengePersonenkonten = "5";
                            }
                        }
                        #endregion
                        }
                        SuchDatei.Clear();
                        SuchAll.Clear();

                        #endregion
                    }
                }
                catch (Exception)
                {
                }
                #endregion
            }
            #endregion
            return listeMandantenstamm;
        }

        /// <summary>
        /// Turns a three-letter month abbreviation, compared without regard to case, into a
        /// two-digit month. Both "mar" and "mär" give "03", and the German forms "mai", "okt" and
        /// "dez" are used. Any other text is returned unchanged, so a numeric month such as "07"
        /// passes through and later converts normally.
        /// </summary>
        private string MonateXml(string MonateXml)
        {
            string tempMonate = MonateXml;

            if (MonateXml.ToLower() == "jan")
            {
                tempMonate = "01";
            }
            else if (MonateXml.ToLower() == "feb")
            {
                tempMonate = "02";
            }
            else if (MonateXml.ToLower() == "mar")
            {
                tempMonate = "03";
            }
            else if (MonateXml.ToLower() == "mär")
            {
                tempMonate = "03";
            }
            else if (MonateXml.ToLower() == "apr")
            {
                tempMonate = "04";
            }
            else if (MonateXml.ToLower() == "mai")
            {
                tempMonate = "05";
            }
            else if (MonateXml.ToLower() == "jun")
            {
                tempMonate = "06";
            }
            else if (MonateXml.ToLower() == "jul")
            {
                tempMonate = "07";
            }
            else if (MonateXml.ToLower() == "aug")
            {
                tempMonate = "08";
            }
            else if (MonateXml.ToLower() == "sep")
            {
                tempMonate = "09";
            }
            else if (MonateXml.ToLower() == "okt")
            {
                tempMonate = "10";
            }
            else if (MonateXml.ToLower() == "nov")
            {
                tempMonate = "11";
            }
            else if (MonateXml.ToLower() == "dez")
            {
                tempMonate = "12";
            }
            return tempMonate;
        }

        /// <summary>
        /// Returns a new record carrying the client data read from stammdaten.csv, so that each
        /// period gets its own object.
        /// </summary>
        private Mandantenstamm MandantenstammKopieren(Mandantenstamm quelle)
        {
            return new Mandantenstamm
            {
                Name1 = quelle.Name1,
                Kurzbezeichnung = quelle.Kurzbezeichnung,
                Strasse = quelle.Strasse,
                Plz = quelle.Plz,
                Ort = quelle.Ort,
                Beraternummer = quelle.Beraternummer,
                Mandantennummer = quelle.Mandantennummer,
                SKR = quelle.SKR,
                SkrArt = quelle.SkrArt,
                SteuerNummer = quelle.SteuerNummer,
                FinanzamtNummer = quelle.FinanzamtNummer,
                VersteuerungsArt = quelle.VersteuerungsArt,
                VersteuerungsZeitraum = quelle.VersteuerungsZeitraum,
                UstID = quelle.UstID,
                PathOriginalFibu = quelle.PathOriginalFibu,
                Provider = quelle.Provider,
                Result = quelle.Result
            };
        }

        /// <summary>
        /// Scans a whole folder tree of a multi-client export. Each stammdaten.csv, except those
        /// whose path contains "AFA", yields one Mandantenstamm from its first line, account
        /// lengths from the nearest susa_0.csv and the fiscal year from index.xml. A client with a
        /// chart code and an account length goes into ListeMandantenAlle together with a redirect
        /// record in ListeMandantenAlleBearbeiten; others produce a warning. An error in one client
        /// is shown and the loop goes on.
        /// </summary>
        public void MandantenAlleEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,ParameterImport parameterImport, Faktoren faktoren, string pathImportMandanten)
        {
            StringReader strReader;
            FileInfo fi;

            List<string> Ordner = new List<string>();
            List<string> TempListe = new List<string>();

            // Every stammdaten.csv below the folder, in enumeration order; each gives at most one
            // client record.
            Ordner = Directory.EnumerateFiles(pathImportMandanten, "stammdaten.csv", System.IO.SearchOption.AllDirectories).ToList();

            for (int z = 0; z < Ordner.Count; z++)
            {
                Mandantenstamm mandantenstamm = new Mandantenstamm();

                fi = new FileInfo(Ordner[z]);
                // The test is case-sensitive and covers the whole path, so a folder named "AFA"
                // anywhere above the file excludes it too.
                if (fi.FullName.Contains("AFA"))
                {
                    continue;
                }
                else
                {
                    // Only the first line of the file is used as the client record; further lines
                    // are ignored.
                    TempListe = File.ReadAllLines(Ordner[z], encoding).ToList();

                    try
                    {
                        strReader = new StringReader(TempListe[0]);
                        using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                        {
                            strReader2.Delimiters = new string[] { ";" };
                            strReader2.TextFieldType = FieldType.Delimited;
                            strReader2.HasFieldsEnclosedInQuotes = true;
                            strReader2.ReadFields();
                        }
                        strReader.Close();
                        strReader.Dispose();
                        strReader = null;
                    }
                    catch (Exception)
                    {
                        strReader = new StringReader(TempListe[0]);
                        using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                        {
                            strReader2.Delimiters = new string[] { ";" };
                            strReader2.TextFieldType = FieldType.Delimited;
                            strReader2.HasFieldsEnclosedInQuotes = false;
                            strReader2.ReadFields();
                        }
                        strReader.Close();
                        strReader.Dispose();
                        strReader = null;
                    }

                    #region Datensatz
                    // Same field layout as in MandantenstammAusWirtschaftsjahr: split at every
                    // semicolon with quotes removed afterwards, so fields must not contain
                    // semicolons.
                    try
                    {
                        string[] tempStamm = TempListe[0].Split(';');
                        mandantenstamm = new Mandantenstamm();
                        mandantenstamm.Name1 = tempStamm[0].Replace("\"", "");
                        mandantenstamm.Kurzbezeichnung = tempStamm[0].Replace("\"", "");
                        mandantenstamm.Strasse = tempStamm[1].Replace("\"", "");

                        // The postcode is the first space-separated word and the town all
                        // words after it; a value without a space gives an empty town.
                        string[] tempPLZOrt = tempStamm[2].Replace("\"", "").Split(' ');
                        mandantenstamm.Plz = tempPLZOrt[0];
                        mandantenstamm.Ort = string.Join(" ", tempPLZOrt.Skip(1));

                        #region Mandantennummer
                        // Example: "1234 00056" gives adviser "1234" and client "56". A
                        // non-numeric client part becomes empty, which later makes the Int64
                        // conversion for the redirect record throw.
                        string[] NumberBeraterMandant = tempStamm[4].Replace("\"", "").Split(' ');
                        mandantenstamm.Beraternummer = NumberBeraterMandant[0];
                        mandantenstamm.Mandantennummer = NumberBeraterMandant[1];

                        if (!long.TryParse(mandantenstamm.Mandantennummer, out long tempMandantennummer))
                        {
                            mandantenstamm.Mandantennummer = string.Empty;
                        }
                        else
                        {
                            mandantenstamm.Mandantennummer = Convert.ToInt64(mandantenstamm.Mandantennummer).ToString();
                        }
                        #endregion

                        #region SKR
                        // Same chart reduction as in the other method: 13, 80 and 81 to "3"; 40
                        // and 54 to "4"; others unchanged.
                        mandantenstamm.SKR = tempStamm[6].Replace("\"", "");
                        switch (mandantenstamm.SKR)
                        {
                            case "13":
                                {
                                    mandantenstamm.SKR = "3";
                                    break;
                                }
                            case "40":
                                {
                                    mandantenstamm.SKR = "4";
                                    break;
                                }
                            case "54":
                                {
                                    mandantenstamm.SKR = "4";
                                    break;
                                }
                            case "80":
                                {
                                    mandantenstamm.SKR = "3";
                                    break;
                                }
                            case "81":
                                {
                                    mandantenstamm.SKR = "3";
                                    break;
                                }
                        }

                        mandantenstamm.SkrArt = "angeliefert";

                        #endregion
                        mandantenstamm.SteuerNummer = tempStamm[11].Replace("\"", "");
                        mandantenstamm.FinanzamtNummer = tempStamm[12].Replace("\"", "");

                        #region Versteuerungsart

                        // "1" gives "soll", "2" gives "ist", anything else "frei".
                        string versteuerungsart = tempStamm[13].Replace("\"", "");

                        if (versteuerungsart == "1")
                        {
                            mandantenstamm.VersteuerungsArt = "soll";
                        }
                        else if (versteuerungsart == "2")
                        {
                            mandantenstamm.VersteuerungsArt = "ist";
                        }
                        else
                        {
                            mandantenstamm.VersteuerungsArt = "frei";
                        }
                        #endregion
                        #region Versteuerungszeitraum

                        // "0" monthly, "1" quarterly, "2" or empty yearly; other codes leave the
                        // field as it was.
                        string versteuerungszeitraum = tempStamm[14].Replace("\"", "");
                        if (versteuerungszeitraum == "0")
                        {
                            mandantenstamm.VersteuerungsZeitraum = "monatlich";
                        }
                        else if (versteuerungszeitraum == "1")
                        {
                            mandantenstamm.VersteuerungsZeitraum = "quartal";
                        }
                        else if (versteuerungszeitraum == "2")
                        {
                            mandantenstamm.VersteuerungsZeitraum = "jahr";
                        }
                        else if (versteuerungszeitraum == "")
                        {
                            mandantenstamm.VersteuerungsZeitraum = "jahr";
                        }
                        #endregion

                        #region Suche nach Ersetzung der LängeSachkonten
                        // Same key-account search as in MandantenstammAusWirtschaftsjahr, but
                        // susa_0.csv is sought below the folder of this stammdaten.csv, so each
                        // client in the tree uses its own balance list. A failure here is
                        // swallowed and may leave LaengeSachkonten empty, in which case the check
                        // further down rejects the client.
                        try
                        {
                            //FÜR JEDE DATEI - für das Beispiel wurde nur die susa_0.csv genommen
                            List<string> SuchDatei = new List<string>();
                            List<string> SuchAll = new List<string>();
                            string Bank = string.Empty;
                            string FuLuL = string.Empty;
                            string Geldtransit = string.Empty;
                            string Kasse = string.Empty;
                            string SV = string.Empty;
                            string AE = string.Empty;
                            string Anlagenabgang = string.Empty;

                            SuchDatei = Directory.EnumerateFiles(fi.DirectoryName, "susa_0.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                            if (SuchDatei.Count > 0)
                            {
                                SuchAll = File.ReadAllLines(SuchDatei[0], encoding).ToList();

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    // The first matching description wins. A non-numeric number
                                    // stops that search and keeps the raw text; a numeric one is
                                    // normalised, e.g. "01200" to "1200". The six searches below
                                    // work the same way.
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        Bank = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(Bank, out double temp))
                                        {
                                            break;
                                        }
                                        Bank = temp.ToString();
                                        Bank = Convert.ToString(Convert.ToInt64(Bank));
                                        break;
                                    }
                                }

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lieferungen und leistungen"))
                                    {
                                        FuLuL = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(FuLuL, out double temp))
                                        {
                                            break;
                                        }
                                        FuLuL = temp.ToString();
                                        FuLuL = Convert.ToString(Convert.ToInt64(FuLuL));
                                        break;
                                    }
                                }

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        Geldtransit = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(Geldtransit, out double temp))
                                        {
                                            break;
                                        }
                                        Geldtransit = temp.ToString();
                                        Geldtransit = Convert.ToString(Convert.ToInt64(Geldtransit));
                                        break;
                                    }
                                }

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        Kasse = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(Kasse, out double temp))
                                        {
                                            break;
                                        }
                                        Kasse = temp.ToString();
                                        Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                        break;
                                    }
                                }

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    // This search requires an exact match on "saldenvorträge".
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("saldenvorträge"))
                                    {
                                        SV = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(SV, out double temp))
                                        {
                                            break;
                                        }
                                        SV = temp.ToString();
                                        SV = Convert.ToString(Convert.ToInt64(SV));
                                        break;
                                    }
                                }

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                                    {
                                        AE = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(AE, out double temp))
                                        {
                                            break;
                                        }
                                        AE = temp.ToString();
                                        AE = Convert.ToString(Convert.ToInt64(AE));
                                        break;
                                    }
                                }

                                for (int r = 0; r < SuchAll.Count; r++)
                                {
                                    if (SuchAll[r].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                    {
                                        Anlagenabgang = SuchAll[r].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        if (!Double.TryParse(Anlagenabgang, out double temp))
                                        {
                                            break;
                                        }
                                        Anlagenabgang = temp.ToString();
                                        Anlagenabgang = Convert.ToString(Convert.ToInt64(Anlagenabgang));
                                        break;
                                    }
                                }

                                #region SKR
                                //SKR-Parameter -Dictionary laden
                                mandantenstamm.SkrParameter(mandantenstamm, Bank, FuLuL, Geldtransit, Kasse, AE, SV, Anlagenabgang);

                                #region Längen Sachkonten & Personenkonten
                                // After SkrParameter, a numeric length is marked as derived and
                                // personal accounts get one digit more; lengths below 4 are raised
                                // to 4 and 5, e.g. "3" gives 4 and 5.
                                if (double.TryParse(mandantenstamm.LaengeSachkonten, out double result))
                                {
                                    mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                                    mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);

                                    if (Convert.ToInt32(mandantenstamm.LaengeSachkonten) < 4)
                                    {
                                        mandantenstamm.LaengeSachkonten = "4";
                                        mandantenstamm.LaengePersonenkonten = "5";
                                    }
                                }
                                #endregion
                                SuchDatei.Clear();
                                SuchAll.Clear();

                                #endregion
                            }
                        }
                        catch (Exception)
                        {
                        }
                        #endregion

                        #region Wirtschaftsjahr
                        // Field 16 is the VAT ID; the provider name is the class name without
                        // namespace, and Result true marks the record as readable.
                        mandantenstamm.UstID = tempStamm[16].Replace("\"", "");

                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;


                        // Each Media element of every index.xml below the client folder overwrites
                        // the fiscal-year fields, so the record keeps the period of the last Media
                        // element read. Piece 3 of the Name split is the second Name text; tokens
                        // 1 to 4 give start month, start year, end month and end year, the start
                        // day is fixed at 01 and the end day comes from DaysInMonth.
                        foreach (string file2 in Directory.EnumerateFiles(mandantenstamm.PathOriginalFibu, "index.xml", System.IO.SearchOption.AllDirectories))
                        {
                            fi = new FileInfo(file2);
                            string OrdnerName = fi.Directory.Name;
                            List<string> ZeitraumAll = new List<string>();


                            XmlDocument xmldocument = new XmlDocument();
                            xmldocument.XmlResolver = null;
                            xmldocument.Load(fi.FullName);

                            XmlNodeList xNlMedia = xmldocument.DocumentElement.GetElementsByTagName("Media");

                            for (int r = 0; r < xNlMedia.Count; r++)
                            {
                                ZeitraumAll.Add(xNlMedia[r].InnerXml.Replace("/", ""));
                            }

                            for (int r = 0; r < ZeitraumAll.Count; r++)
                            {
                                string TempText001 = ZeitraumAll[r].Split(new string[] { "<Name>" }, StringSplitOptions.None)[3].Replace("Stammdaten ", "");
                                string[] WirtschaftsjahrWerte = TempText001.Split(new string[] { " ", "-" }, StringSplitOptions.None);

                                string StartTag = "01";
                                string StartMonat = MonateXml(WirtschaftsjahrWerte[1].Replace(" ", "").Replace(".", string.Empty));
                                string StartJahr = WirtschaftsjahrWerte[2].Replace(" ", "");
                                string EndeJahr = WirtschaftsjahrWerte[4].Replace(" ", "");
                                string EndeMonat = MonateXml(WirtschaftsjahrWerte[3].Replace(" ", "").Replace(".", string.Empty));
                                int DivEndeTag = DateTime.DaysInMonth(Convert.ToInt32(EndeJahr), Convert.ToInt32(EndeMonat));

                                mandantenstamm.WjBeginnTag = StartTag.ToString();
                                mandantenstamm.WjBeginnMonat = StartMonat.ToString();
                                mandantenstamm.WjBeginnJahr = StartJahr.ToString();
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEndeTag = DivEndeTag.ToString();
                                mandantenstamm.WjEndeMonat = EndeMonat.ToString();
                                mandantenstamm.WjEndeJahr = EndeJahr.ToString();
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                            }
                        }
                        
                        // Holds the target chart number as text; it stays empty when the client is
                        // rejected below. A client is accepted only when SKR is set and
                        // LaengeSachkonten is non-empty.
                        string sKRParameter = string.Empty;
                        #endregion

                        //Kontenplanermittlung
                        if (mandantenstamm.SKR != null & !string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            // Kontenrahmen maps the base chart and account length, together with
                            // parameterImport and 0, to the target chart number, stored as text
                            // for the redirect record. SKR and LaengeSachkonten must be numeric,
                            // otherwise Convert.ToInt32 throws and the client is reported by the
                            // catch below.
                            int value = Kontenrahmen.Get_Addison_SKR(parameterImport, 0, Convert.ToInt32(mandantenstamm.SKR), Convert.ToInt32(mandantenstamm.LaengeSachkonten));
                            sKRParameter = value.ToString();

                            #region Umleitung
                            // The redirect record starts with identical client number, chart and
                            // lengths on the old and new side, the personal account length being
                            // the general length plus one, and an empty redirect path.
                            // Beraternummer and Mandantennummer must be numeric, or
                            // Convert.ToInt64 throws and neither list receives the client.
                            ArchivDVD umleitung = new ArchivDVD()
                            {
                                Berater = Convert.ToInt64(mandantenstamm.Beraternummer),
                                Mandant_Nr_Alt = Convert.ToInt64(mandantenstamm.Mandantennummer),
                                Mandant_Nr_Neu = Convert.ToInt64(mandantenstamm.Mandantennummer),
                                Name1 = mandantenstamm.Name1,
                                Skr_Alt = Convert.ToInt32(mandantenstamm.SKR),
                                Laenge_Sachkonten_Alt = Convert.ToInt32(mandantenstamm.LaengeSachkonten),
                                Laenge_Personenkonten_Alt = Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1,
                                Jahr = mandantenstamm.Jahr,
                                Skr_Neu_Basis = Convert.ToInt32(mandantenstamm.SKR),
                                Skr_Neu_Addison = sKRParameter,
                                Laenge_Sachkonten_Neu = Convert.ToInt32(mandantenstamm.LaengeSachkonten),
                                Laenge_Personenkonten_Neu = Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1,
                                Path_Umleitung = string.Empty,
                                Provider = NameDerKlasse.Split('.').Last()
                            };
                            #endregion

                            //Liste Mandant alle beinhaltet alle Mandanten aus den GDPDU-daten
                            thirdPartyProvidersImport.ListeMandantenAlle.Add(mandantenstamm);
                            //Liste Mandant alle umleiten beinhaltet alle jahre und kontenermittlung aus den GDPdU-Daten
                            thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Add(umleitung);

                        }
                        else
                        {
                            // The warning names year and client; the client is left out of both
                            // lists.
                            MessageBox.Show("Das Jahr " + mandantenstamm.Jahr + " bei Mandant " + mandantenstamm.Mandantennummer + " hat Fehler in den GDPdU Daten bei der Ermittlung des Kontenplans und wird nicht in die Liste aufgenommen! ", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Analyse alle Mandanten", MessageBoxButtons.OK, MessageBoxIcon.Error);                      
                    }
                    #endregion
                }
            }
        }

        /// <summary>
        /// Runs the full conversion of the export found under faktoren.Path_Import. It sorts the
        /// CSV files by name into the sections enabled in faktoren, reads the document-name list,
        /// builds the column maps, derives collective accounts, and then runs the account, posting
        /// and fixed-asset passes. The order matters: Konten and the posting methods find every
        /// column through the maps from DatenfelderErmitteln, and Konten reads the collective
        /// accounts that Verdichtungskonten stores in Dict_Verdichtung.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            List<string> listeOriginalbuchungen = new List<string>();
            List<string> listeOriginalBelegeNamen = new List<string>();
            string path_Sachkonten_Salden = string.Empty;
            string path_Buchungen = string.Empty;
            string path_Buchungen_Temp = string.Empty;
            string path_Anlagen_Inventarstamm = string.Empty;
            string path_Anlagen_Inventar_Entwicklung = string.Empty;
            string path_Anlagen_Inventar_Bewegung = string.Empty;

            // All CSV files anywhere below the import folder are visited; names are compared
            // lower-cased.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);
                string Dateiname = fi.Name.ToLower();

                // susa_0.csv feeds both the account pass and the balance lists, so either checkbox
                // keeps its path. When several files share a name the last one enumerated wins,
                // except for journals: the lines of every journal2_0.csv are appended to one list.
                if (Dateiname.Equals("susa_0.csv"))
                {
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Saldenlisten)
                    {
                        path_Sachkonten_Salden = fi.FullName;
                    }
                }
                else if (Dateiname.Equals("journal2_0.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = fi.FullName;
                        path_Buchungen_Temp = fi.FullName;
                        try
                        {
                            // Journal lines are read into memory here because Verdichtungskonten
                            // and Buchungen both work on this list; a read error is shown and
                            // leaves the list as it was.
                            listeOriginalbuchungen.AddRange(File.ReadAllLines(path_Buchungen, encoding).ToList());
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if (Dateiname.Contains("inventarmerkmale"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        path_Anlagen_Inventarstamm = fi.FullName;
                    }
                }
                else if (Dateiname.Contains("inventarentwicklung"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        path_Anlagen_Inventar_Entwicklung = fi.FullName;
                    }
                }
                else if (Dateiname.Contains("inventarbewegung"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        path_Anlagen_Inventar_Bewegung = fi.FullName;
                    }
                }
            }
            #region BelegeKlarnamen einlesen
            string path = faktoren.Path_Import;
            // The document-name file is the first CSV whose lower-cased name contains adviser and
            // old client number joined by an underscore, e.g. "1234_56". Once it has been read,
            // Belege_Ermitteln runs and the search stops; a file that cannot be read is reported
            // and the search continues with the next file.
            if (faktoren.Dokumente_Aufbereiten)
            {
                foreach (string file in Directory.EnumerateFiles(path, "*.csv", System.IO.SearchOption.AllDirectories))
                {
                    try
                    {
                        fi = new FileInfo(file);
                        if (fi.Name.ToLower().Contains(faktoren.Beraternummer + "_" + faktoren.Mandant_Nummer_Alt))
                        {
                            string pathBelegeKlarnamen = fi.FullName;
                            try
                            {
                                listeOriginalBelegeNamen = File.ReadAllLines(pathBelegeKlarnamen, encoding).ToList();
                                // Belege_Ermitteln receives only faktoren; the lines read here are
                                // used later by BelegeKonvertieren when postings carry a document
                                // id.
                                thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                                break;
                            }
                            catch (Exception)
                            {
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Belege Klarnamen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Belege Klarnamen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }

            #endregion
            #region Dictionary
            // Must run before Konten and the posting methods, which locate every column by the
            // names collected here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            #endregion
            // Collective accounts are derived only when a journal was selected, since
            // path_Buchungen_Temp is set together with the journal list.
            if (!string.IsNullOrEmpty(path_Buchungen_Temp))
            {
                Verdichtungskonten(listeOriginalbuchungen, faktoren, kontenrahmen_Alt);
            }
            // Account master data and balances are built whenever susa_0.csv was selected for
            // accounts or balance lists.
            if (!string.IsNullOrEmpty(path_Sachkonten_Salden))
            {
                Konten(path_Sachkonten_Salden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #region Buchungen
            // Aufbereitung_Buchungssatz chooses the posting source: 0 converts the journal line by
            // line, 1 builds summary postings from the balance list, and any other value creates
            // no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Buchungen))
                {
                    Buchungen(listeOriginalbuchungen, listeOriginalBelegeNamen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(path_Sachkonten_Salden))
                {
                    Buchungen_Saldenliste(path_Sachkonten_Salden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            #endregion

            #region Anlagenbuchhaltung

            // The asset passes need the master file. The development and movement files are read
            // too, and an empty path for either makes ReadAllLines throw, which the catch reports
            // as incomplete asset data before any pass runs.
            if (!string.IsNullOrEmpty(path_Anlagen_Inventarstamm) & faktoren.Chk_Anlagenbuchhaltung)
            {
                try
                {
                    List<string> listeOriginalAnlagenInventarStamm = new List<string>();
                    List<string> listeOriginalAnlagenEntwicklung = new List<string>();
                    List<string> listeOriginalAnlagenBewegung = new List<string>();

                    listeOriginalAnlagenInventarStamm = File.ReadAllLines(path_Anlagen_Inventarstamm, encoding).ToList();
                    listeOriginalAnlagenEntwicklung = File.ReadAllLines(path_Anlagen_Inventar_Entwicklung, encoding).ToList();
                    listeOriginalAnlagenBewegung = File.ReadAllLines(path_Anlagen_Inventar_Bewegung, encoding).ToList();

                    // The passes append to ListeInventarBewegung in this order, so the list holds
                    // carry-forwards first, then normal depreciation, additions, disposals and
                    // closing totals. Cancel inside one pass ends only that pass; the next still
                    // runs.
                    AnlagenbuchhaltungStamm(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, listeOriginalAnlagenBewegung, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungAfa(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungZugang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungAbgang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, listeOriginalAnlagenBewegung, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungSumme(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                }
                catch (Exception)
                {
                    MessageBox.Show("Es konnten nicht alle Daten zur Anlagenbuchhaltung gefunden werden. Die GDPdU Ausgabe für die Anlagenbuchhaltung ist unvollständig.", "Daten Anlag unvollständig", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
        }
        #endregion

        #endregion
        #region Methoden im Konvertierunngsprozess: Verdichtungskonten

        /// <summary>
        /// Derives collective accounts from the journal. Lines are grouped by column 15; in each
        /// group the first line whose account (column 5) has more digits than
        /// faktoren.Alt_Skr_Laenge_Sachkonten is taken as the personal account. The collective
        /// account is the first other line of the group with a different account, equal amount
        /// (column 6) and equal debit/credit mark (column 8), excluding the debtor and creditor
        /// opening-balance accounts. Each pair goes into Dict_Verdichtung and the collective
        /// account into the skip list.
        /// </summary>
        private void Verdichtungskonten(List<string> listeBuchungenVerdichtung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // The skip list of the source chart is emptied first, so after this method it holds
            // exactly the collective accounts found in this journal.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // Column 15, quotes removed, is the grouping key, so all lines of one posting group
            // are looked at together.
            foreach (var Gruppe in from s in listeBuchungenVerdichtung group s by s.Split(';').ElementAt(15).Replace("\"", "") into grp select grp)
            {
                List<string> Buchungssaetze = new List<string>();
                foreach (var s in Gruppe)
                {
                    Buchungssaetze.Add(s.ToString());
                }
                #region Konto/Verdichtungskontenermittlung
 
                string Konto = "0";
                string VerdichtungsKonto = string.Empty;
                // Amount and debit/credit mark of the personal-account line, used to find the
                // matching line of the collective account.
                double Betrag = 0;
                string sollhaben = string.Empty;

                for (int i = 0; i < Buchungssaetze.Count; i++)
                {
                    string tempKonto = Buchungssaetze[i].Split(';').ElementAt(5).Replace("\"", "");
                    try
                    {
                        // The digit count decides between personal and general account. Example
                        // with a general-ledger length of 4: "10001" has 5 digits and qualifies,
                        // "1400" does not. A line whose account or amount cannot be converted is
                        // passed over by the empty catch.
                        if (Convert.ToInt64(tempKonto.Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                        {
                            Konto = Convert.ToInt64(tempKonto).ToString();
                            Betrag = Convert.ToDouble(Buchungssaetze[i].Split(';').ElementAt(6).Replace("\"", ""));
                            sollhaben = Buchungssaetze[i].Split(';').ElementAt(8).Replace("\"", "");
                            break;
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                // Konto stays "0" when the group has no personal account, and then no collective
                // account is sought.
                if (Konto != "0")
                {
                    for (int i = 0; i < Buchungssaetze.Count; i++)
                    {
                        string tempKonto = Buchungssaetze[i].Split(';').ElementAt(5).Replace("\"", "");
                        try
                        {
                            double tempBetrag = Convert.ToDouble(Buchungssaetze[i].Split(';').ElementAt(6).Replace("\"", ""));
                            string tempSollhaben = Buchungssaetze[i].Split(';').ElementAt(8).Replace("\"", "");
                            if (Convert.ToInt64(tempKonto) != Convert.ToInt64(Konto)
                                && Betrag == tempBetrag
                                && !string.IsNullOrEmpty(tempKonto)
                                && Convert.ToInt64(tempKonto) != faktoren.Neu_Skr_Sv_Deb
                                && Convert.ToInt64(tempKonto) != faktoren.Neu_Skr_Sv_Kred
                                && sollhaben == tempSollhaben
                                )
                            {
                                VerdichtungsKonto = Convert.ToInt64(tempKonto).ToString();
                                break;
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                #endregion
                // Only complete pairs are stored; an existing key keeps its first collective
                // account, and each collective account enters the skip list once with value 0.
                if (Convert.ToInt64(Konto) > 0 && !string.IsNullOrEmpty(VerdichtungsKonto))
                {
                    if (!Dict_Verdichtung.ContainsKey(Konto))
                        Dict_Verdichtung.Add(Konto, VerdichtungsKonto);

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(VerdichtungsKonto))
                        kontenrahmen_Alt.dictSkipkonten.Add(VerdichtungsKonto, 0);
                }
            }
        }

        #endregion
        #region Methoden im Konvertierunngsprozess: Datenfelder ermittel

        /// <summary>
        /// Builds the column maps for the balance list and the journal from index.xml: for each
        /// Table whose URL names susa_0.csv or journal2_0.csv, the Name of every child of
        /// VariableLength gets the next index, starting at 0. index.xml must lie in the parent of
        /// the folder holding the first journal2_0.csv found. Both maps are replaced at the start,
        /// so without a journal they stay empty and the later passes skip every row.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, Int32>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, Int32>();

            string search1 = "index.xml";
            List<string> SuchAll = new List<string>();
            SuchAll = Directory.EnumerateFiles(faktoren.Path_Import, "journal2_0.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            if (SuchAll.Count > 0)
            {
                // DirectoryInfo is built from the file path itself: the first Parent is the
                // journal's folder, the second its parent. Example: C:\Export\Daten\journal2_0.csv
                // leads to C:\Export\index.xml.
                DirectoryInfo dI = new DirectoryInfo(SuchAll.First());
                dI = dI.Parent;
                dI = dI.Parent;

                if (File.Exists(System.IO.Path.Combine(dI.FullName, search1)))
                {
                    XmlDocument xmldocument = new XmlDocument();
                    xmldocument.XmlResolver = null;

                    try
                    {
                        xmldocument.Load(System.IO.Path.Combine(dI.FullName, search1));
                        // The pattern finds every Table element at any depth below any Media
                        // element.
                        XmlNodeList xnllistMedien = xmldocument.DocumentElement.SelectNodes("//Media//Table");

                        foreach (XmlNode xnUrl in xnllistMedien)
                        {
                            // The ?? only covers a null InnerText; a Table without URL throws, the
                            // outer catch reports it and the method returns with whatever the maps
                            // hold so far.
                            if ((xnUrl.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("susa_0.csv"))
                            {
                                var node = xnUrl.SelectSingleNode("VariableLength");
                                try
                                {
                                    int enter = 0;
                                    // Children without a Name element are skipped without using up
                                    // an index; a name seen again keeps its first index and does
                                    // not advance the counter. Example: children KONTO_NR,
                                    // KONTO_BEZ, EB_WERT get 0, 1 and 2.
                                    foreach (XmlNode item in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, enter);
                                            enter++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    // A Table without VariableLength leaves node null, the loop
                                    // throws, and continue moves on to the next Table.
                                    continue;
                                }
                            }
                            if ((xnUrl.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journal2_0.csv"))
                            {
                                var node = xnUrl.SelectSingleNode("VariableLength");
                                try
                                {
                                    int enter = 0;

                                    foreach (XmlNode item in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, enter);
                                            enter++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    MessageBox.Show("Die Feldbeschreibung des Journals in der index.xml konnte nicht gelesen werden. Buchungen können nicht übernommen werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message + Environment.NewLine +
                            Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                            "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    // After a successful load the method ends here; a missing index.xml is
                    // reported in the else branch and both maps stay empty.
                    return;
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                SuchAll.Clear();
            }
        }

        #endregion
        #region Methoden im Konvertierunngsprozess: Konten

        /// <summary>
        /// Turns susa_0.csv into account master data and balances. Each row becomes a
        /// general-ledger, debtor or creditor account, chosen by the source number times
        /// Multiplikator_Sachkonten, plus a Saldo with opening balance, annual debit, annual credit
        /// and closing balance. Columns are found by name through Dict_Kontenplan, except the
        /// last-month amounts, read from columns 7 and 8. Finally the lists are de-duplicated with
        /// Distinct and sorted by numeric account number.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        { 
            // PrepareData from Faktoren returns the rows of the file as field arrays, split at
            // semicolons and decoded with the class encoding.
            List<string[]> tempListeStammSachKonten = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            long index = -1;

            foreach (string[] Tagmanager in tempListeStammSachKonten)
            {
                index++;
                // Fresh objects for every row; only those matching the account's class are stored.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                Saldo saldo = new Saldo();
                int dummyInt = 0;
                #region   

                try
                {
                    #region Allgemein

                    // Master records are dated at fiscal-year start, balances at fiscal-year end,
                    // and every balance uses the new chart's clearing account as counter account.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    #endregion
                    #region Ermittlung: Kontonummer
                    // Without a KONTO_NR column nothing can be mapped, so the row is skipped.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out dummyInt))
                    {
                        sachkonto.AltKonto = Tagmanager[dummyInt].Replace("\"", "");

                        // Numeric source numbers are normalised through double, e.g. "0001200"
                        // becomes "1200"; non-numeric text is kept as it is.
                        if (Double.TryParse(sachkonto.AltKonto, out double result))
                        {
                            sachkonto.AltKonto = result.ToString();
                        }

                        // Konverter_Konto_Kontenplan maps the source number into the target chart,
                        // KrWechselAktiv telling whether a chart change is in effect; a
                        // non-numeric result is handled below.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (double.TryParse(sachkonto.KONTO, out double result1))
                        {
                        }
                        else
                        {
                            // Without chart change the account is marked rejected and listed for
                            // the user's attention; with chart change it is dropped silently.
                            // Either way it gets no balance.
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                    }
                    else
                        continue;
                    #endregion

                    #region Ermittlung: Sachkontotext 

                    // The description serves as both short and long text.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_BEZ", out dummyInt))
                    {
                        sachkonto.KURZBEZ = Tagmanager[dummyInt].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = Tagmanager[dummyInt].Replace("\"", "");
                    }
                    #endregion

                    #region Sachkonto: Splitt
                    // A target number with a dot carries a sub-account: "1200.5" gives account
                    // "1200" and sub-account "5", created by UnterkontoSachkontoErmitteln with the
                    // account's description. The account's own texts are cleared then, and the
                    // sub-account is stored only when the account is classed as general ledger
                    // below.
                    string[] tempKonto = sachkonto.KONTO.Split('.');
                    if (tempKonto.Length > 1)
                    {
                        #region Sachkonten, die als Personenkonten ausgehen
                        sachkonto.KONTO = tempKonto[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn,
                                                                                    tempKonto[1],
                                                                                    sachkonto.BEZEICHNUNG,
                                                                                    tempKonto[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                        #endregion
                    }
                    #endregion

                    #region  Sachkonto: Jahr-, Buchungs-, Sammel-, Sonderkonto
                    if (double.TryParse(sachkonto.KONTO, out double resultKonto))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    #endregion


                    #region Finanzkonten OK

                    #region MyRegion
                    // An opening value that cannot be converted counts as 0 instead of failing the
                    // row.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("EB_WERT", out dummyInt))
                    {
                        try
                        {
                            saldo.EbSaldo = Convert.ToDouble(Tagmanager[dummyInt].Replace("\"", ""));
                        }
                        catch (Exception)
                        {
                            saldo.EbSaldo = 0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("AKTIV_PASSIV", out dummyInt))
                    {
                        saldo.VorzeichenEB = Tagmanager[dummyInt].Replace("\"", "");

                        // AKTIV_PASSIV "P" marks a liabilities-side balance: the amount goes to
                        // EbHaben and EbSaldo turns negative; any other value puts it into EbSoll.
                        // Example: 500 with "P" gives EbHaben 500 and EbSaldo -500.
                        if (saldo.VorzeichenEB == "P")
                        {
                            saldo.EbHaben = saldo.EbSaldo;
                            saldo.EbSaldo *= -1;
                        }
                        else
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }
                    }
 
                    // Annual debit and credit totals; unlike the opening value, a non-numeric
                    // total throws and reaches the row's error dialog.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_SOLL", out dummyInt))
                    {
                        saldo.JvkzSoll = Convert.ToDouble(Tagmanager[dummyInt].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_HABEN", out dummyInt))
                    {
                        saldo.JvkZHaben = Convert.ToDouble(Tagmanager[dummyInt].Replace("\"", ""));
                    }

                    // SaldoLetzterMonat gets columns 7 and 8 by fixed position, not through the
                    // column map.
                    saldo.SaldoLetzterMonat(Convert.ToDouble(Tagmanager[7].Replace("\"", "")), Convert.ToDouble(Tagmanager[8].Replace("\"", "")), faktoren);
                    // Both results are rounded to cents. Example: opening -500, debit 200, credit
                    // 50 give JahrBewegung 150 and EndSaldo -350.
                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll - saldo.JvkZHaben), 2);

                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben), 2);
                    #endregion

                    #endregion

                    // Classification compares the source number times Multiplikator_Sachkonten
                    // with the new chart's ranges: below the debtor start it is general ledger,
                    // above the general-ledger end and below the creditor start it is a debtor,
                    // everything else a creditor. Example with multiplier 1, general ledger up to
                    // 9999, debtors from 10000 and creditors from 70000: 1200 is S, 10001 is D,
                    // 70005 is K.
                    if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        sachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        // A sub-account from a dotted number is kept only here, for general-ledger
                        // accounts; SATZARTUKTO "UK" shows one was created.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            { thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto); }
                        }

                        saldo.TypKonto = "S";
                        saldo.AltKonto = sachkonto.AltKonto;
                        saldo.KONTO = sachkonto.KONTO;
                        saldo.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);

                    }
                    else if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten &
                        Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        personenkonto.TypKonto = "D";
                        #region personenkonto

                        // The personal account keeps the KONTO_NR text as delivered as its
                        // AltKonto, without the number normalisation applied to the general-ledger
                        // record.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out dummyInt))
                        {
                            personenkonto.AltKonto = Tagmanager[dummyInt].Replace("\"", "");

                            // The personal number is converted from the normalised source number
                            // and multiplied when Multiplikator_Personenkonten is above 1, e.g.
                            // 10001 × 10 = 100010.
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // A number outside the new debtor range opens Error_Multiplizieren: OK
                            // lists the account for the user's attention and skips the row, any
                            // other answer ends Konten at once, before the sorting at the end.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                                Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                        }
                        else
                            continue;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_BEZ", out dummyInt))
                        {
                            personenkonto.KURZBEZ = Tagmanager[dummyInt].Replace("\"", "");
                            personenkonto.BEZEICHNUNG = Tagmanager[dummyInt].Replace("\"", "");
                            personenkonto.BEZEICHNUNG2 = Tagmanager[dummyInt].Replace("\"", "");
                        }

                        // The collective account is looked up by the source personal number,
                        // then mapped into the target chart (an empty value passes through the
                        // converter too) and extended only when non-empty.
                        string tempVerdichtungsKonto = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(sachkonto.AltKonto).ToString()))
                            tempVerdichtungsKonto = Dict_Verdichtung[Convert.ToInt64(sachkonto.AltKonto).ToString()];

                        personenkonto.VERDICHTKONTO = tempVerdichtungsKonto;
                        
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                        saldo.TypKonto = "D";
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.BEZEICHNUNG;

                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);

                        #endregion
                    }
                    else
                    {
                        #region personenkonto
                        // Creditors follow the same steps as debtors, checked against the creditor
                        // range.
                        personenkonto.TypKonto = "K";

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out dummyInt))
                        {
                            personenkonto.AltKonto = Tagmanager[dummyInt].Replace("\"", "");

                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // Outside the new creditor range: OK lists the account and skips the
                            // row, any other answer ends the method before the sorting.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                                Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                        }
                        else
                            continue;


                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_BEZ", out dummyInt))
                        {
                            personenkonto.KURZBEZ = Tagmanager[dummyInt].Replace("\"", "");
                            personenkonto.BEZEICHNUNG = Tagmanager[dummyInt].Replace("\"", "");
                            personenkonto.BEZEICHNUNG2 = Tagmanager[dummyInt].Replace("\"", "");
                        }

                        string tempVerdichtungsKonto = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(sachkonto.AltKonto).ToString()))
                            tempVerdichtungsKonto = Dict_Verdichtung[Convert.ToInt64(sachkonto.AltKonto).ToString()];

                        personenkonto.VERDICHTKONTO = tempVerdichtungsKonto;
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                        saldo.TypKonto = "K";
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.BEZEICHNUNG;

                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);

                        #endregion
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception; OK continues with the next row, any other
                    // answer ends the method and skips the sorting below.
                    if (sachkonto.ErrorResult(ex, index).ToString() == DialogResult.OK.ToString())
                        continue;
                    else
                        return;
                }
                #endregion
            }


            tempListeStammSachKonten.Clear();

            // Distinct removes repeats as judged by the types' equality; then each list is ordered
            // by KONTO converted to Int64, which needs every KONTO to be numeric.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();


        }
        #endregion

        #region Methoden im Konvertierunngsprozess: Buchungen

        /// <summary>
        /// Converts the journal line by line into postings: account and counter account are mapped
        /// through the source chart, the amount is signed by debit/credit, and dates, texts, cost
        /// centre, document link and tax hints are copied. Lines whose account SkipKonto_Check
        /// reports, or with amount 0, are dropped; rejected accounts go to the notice list. All
        /// postings are handed to Buchungen_Einzeln_BSL4 only at the end, so a Cancel in the error
        /// dialog passes none of this run's postings on.
        /// </summary>
        private void Buchungen(List<string> listeOriginalbuchungen, List<string> listeOriginalBelegeNamen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Allgemein

            StringReader strReader;

            #endregion
            List<Buchung> listeBuchung_checkKontenplan = new List<Buchung>();

            for (int i = 0; i < listeOriginalbuchungen.Count; i++)
            {
                //Datensatz
                Buchung buchung_checkKontenplan = new Buchung();
                Unterkonto unterkonto_checkKontenplan = new Unterkonto();
                string[] tempBuchungen;

                try
                {
                    // Each line is parsed with quote handling first; a line the parser rejects as
                    // malformed is parsed again with quotes treated as ordinary characters.
                    strReader = new StringReader(listeOriginalbuchungen[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = true;
                        tempBuchungen = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    strReader = new StringReader(listeOriginalbuchungen[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = false;
                        tempBuchungen = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }

                try
                {
                    #region Allgemein

                    buchung_checkKontenplan.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #endregion

                    #region Ermittlung: Konto/Gegenkonto/Betrag
                    int DummmyINT = 0;
                    // Without a KONTO_NR column the line is skipped. The source number is
                    // normalised, e.g. "0001200" to "1200", before SkipKonto_Check; a true result
                    // drops the line.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_NR", out DummmyINT))
                    {
                        #region Konto
                        buchung_checkKontenplan.AltKonto = tempBuchungen[DummmyINT].Replace("\"", "");
                        if (Double.TryParse(buchung_checkKontenplan.AltKonto, out double result))
                        {
                            buchung_checkKontenplan.AltKonto = result.ToString();
                        }
                        bool skipkonto_KTO = false;
                        if (double.TryParse(buchung_checkKontenplan.AltKonto, out Double result1))
                        {
                            skipkonto_KTO = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung_checkKontenplan.AltKonto).ToString());
                        }
                        else
                        {
                            skipkonto_KTO = kontenrahmen_Alt.SkipKonto_Check(buchung_checkKontenplan.AltKonto);
                        }

                        //Prüfung auf Übernahme Konto
                        if (skipkonto_KTO == true)
                            continue;

                        // Ermitteln_Konto maps the account into the target chart with the help of
                        // the sub-account object; a rejected account sends the line to the notice
                        // list.
                        buchung_checkKontenplan.KONTO = buchung_checkKontenplan.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto_checkKontenplan).ToString();

                        if (buchung_checkKontenplan.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung_checkKontenplan);
                            continue;
                        }
                        #endregion
                    }
                    else
                        continue;


                    #region Gegenkonto
                    // The counter account is mapped the same way, without the skip check; without
                    // a GKTO_NR column it stays unset.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTO_NR", out DummmyINT))
                    {
                        buchung_checkKontenplan.AltGegenkonto = tempBuchungen[DummmyINT].Replace("\"", "");
                        if (Double.TryParse(buchung_checkKontenplan.AltGegenkonto, out double result))
                        {
                            buchung_checkKontenplan.AltGegenkonto = result.ToString();
                        }
                        buchung_checkKontenplan.GEGENKONTO = buchung_checkKontenplan.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto_checkKontenplan).ToString();

                        if (buchung_checkKontenplan.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung_checkKontenplan);
                            continue;
                        }
                    }
                    #endregion

                    #region Betrag
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UMSATZ", out DummmyINT))
                    {
                        buchung_checkKontenplan.BETRAG = Convert.ToDouble(tempBuchungen[DummmyINT].Replace("\"", ""));

                        // Zero amounts produce no posting.
                        if (buchung_checkKontenplan.BETRAG == 0)
                        {
                            continue;
                        }
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLL_HABEN", out DummmyINT))
                    {
                        buchung_checkKontenplan.BetragVorzeichen = tempBuchungen[DummmyINT].Replace("\"", "");
                        // Credit lines get a negative amount: 100 marked "H" becomes -100.
                        if (buchung_checkKontenplan.BetragVorzeichen == "H")
                        {
                            buchung_checkKontenplan.BETRAG *= -1;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STORNO_UST", out DummmyINT))
                    {
                        // The STORNO_UST code is kept in GeneralumkehrGU; for code "17" the amount
                        // keeps its sign.
                        buchung_checkKontenplan.GeneralumkehrGU = tempBuchungen[DummmyINT].Replace("\"", "");
                        if (buchung_checkKontenplan.GeneralumkehrGU == "17")
                        {
                            buchung_checkKontenplan.BETRAG = buchung_checkKontenplan.BETRAG;
                        }

                    }

                    #endregion
                    #endregion
                    #region Sortierung, FremdID, Belegnummer
                    //SortNumber

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHUNGSNUMMER", out DummmyINT))
                    {
                        buchung_checkKontenplan.Buchungssatznummer = tempBuchungen[DummmyINT].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("JOURNAL_NR", out DummmyINT))
                    {
                        string tempJournal = string.Empty;
                        tempJournal = tempBuchungen[DummmyINT].Replace("\"", "");

                        // Sort key and second document number are posting number and journal
                        // number joined as text, e.g. "153" and "2" give "1532"; without
                        // JOURNAL_NR both stay unset.
                        buchung_checkKontenplan.SortNumber = buchung_checkKontenplan.Buchungssatznummer + tempJournal;
                        buchung_checkKontenplan.BELEGNR2 = buchung_checkKontenplan.SortNumber;
                    }

                    #region BelegeKlarnamen
                    // The document number is taken as delivered.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_NR", out DummmyINT))
                    {
                        buchung_checkKontenplan.BELEGNR = tempBuchungen[DummmyINT].Replace("\"", "");
                    }
                    #endregion

                    #endregion
                    #region Kost1 überschreiben

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KOSTENSTELLE", out DummmyINT))
                    {
                        buchung_checkKontenplan.KOST1 = tempBuchungen[DummmyINT].Replace("\"", "");
                        buchung_checkKontenplan.GKOST1 = tempBuchungen[DummmyINT].Replace("\"", "");

                        // The cost centre is set on both sides and replaced through the source
                        // chart's Dict_Kost1 map when listed there.
                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung_checkKontenplan.KOST1))
                        {
                            buchung_checkKontenplan.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung_checkKontenplan.KOST1];
                            buchung_checkKontenplan.GKOST1 = buchung_checkKontenplan.KOST1;
                        }
                    }

                    #endregion

                    #region Ermittlung: Belegdatum/Buchungsdatum
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_DAT", out DummmyINT))
                    {
                        // Document dates arrive as day.month.two-digit year and get "20" put
                        // before the year: "05.03.21" becomes "05.03.2021". The date is passed to
                        // BelegdatumsPruefung_mit_BuchungsdatumTag, and the posting date is then
                        // set equal to it.
                        string[] tempBelegDat = tempBuchungen[DummmyINT].Replace("\"", "").Split('.');
                        string tempTag = tempBelegDat[0];
                        string tempMonat = tempBelegDat[1];
                        string tempJahr = tempBelegDat[2];

                        buchung_checkKontenplan.BELEGDATUM = tempTag + "." + tempMonat + ".20" + tempJahr;
                        buchung_checkKontenplan.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung_checkKontenplan.BELEGDATUM), faktoren);
                        buchung_checkKontenplan.BUCHUNGSDATUMTAG = buchung_checkKontenplan.BELEGDATUM;

                        // WjMonat takes the fiscal month of the posting date, counted from the
                        // fiscal-year start month; calendar year and month are stored as text as
                        // well.
                        buchung_checkKontenplan.WjMonat = (DateTime.Parse(buchung_checkKontenplan.BUCHUNGSDATUMTAG).Month - Convert.ToDateTime(faktoren.Wj_Beginn).Month + 12) % 12 + 1;
                        buchung_checkKontenplan.KaldenderJahrJahr = DateTime.Parse(buchung_checkKontenplan.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung_checkKontenplan.KaldenderJahrMonat = DateTime.Parse(buchung_checkKontenplan.BUCHUNGSDATUMTAG).Month.ToString();
                    }


                    #endregion
                    #region Buchungstext
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_TEXT", out DummmyINT))
                    {
                        // Semicolons inside the posting text become hyphens.
                        buchung_checkKontenplan.BUCHUNGSTEXT = tempBuchungen[DummmyINT].Replace("\"", "").Replace(";", "-");
                    }
                    #endregion
                    #region USTID
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_ID", out DummmyINT))
                    {
                        buchung_checkKontenplan.BUCH_USTID = tempBuchungen[DummmyINT].Replace("\"", "");
                    }
                    #endregion
                    #region Dokumente
                    // A document link is resolved only when the DOKUMENTEN_ID column exists and
                    // document preparation is switched on; an empty id gives no link.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DOKUMENTEN_ID", out DummmyINT) && faktoren.Dokumente_Aufbereiten == true)
                    {
                        buchung_checkKontenplan.SuchstringBelegLink = tempBuchungen[DummmyINT].Replace("\"", "");

                        if (buchung_checkKontenplan.SuchstringBelegLink != "")
                        {
                            buchung_checkKontenplan.BELEGLINK = BelegeKonvertieren(buchung_checkKontenplan.SuchstringBelegLink, faktoren, listeOriginalBelegeNamen);
                        }
                    }
                    #endregion

                    #region Übersteuerungsdaten
                    // Tax rate, tax type and special VAT case are copied unchanged into free
                    // fields 1 to 3.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SATZ", out DummmyINT))
                    {
                        buchung_checkKontenplan.BU_FREIESFELD1 = tempBuchungen[DummmyINT].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STEUER_ART", out DummmyINT))
                    {
                        buchung_checkKontenplan.BU_FREIESFELD2 = tempBuchungen[DummmyINT].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SONDER_VERHALT_UST", out DummmyINT))
                    {
                        buchung_checkKontenplan.BU_FREIESFELD3 = tempBuchungen[DummmyINT].Replace("\"", "");
                    }
                    #endregion

                    // Account types are determined from the source numbers, not the converted
                    // ones; a non-numeric source account throws here and reaches the error dialog.
                    buchung_checkKontenplan.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung_checkKontenplan.AltKonto), faktoren);
                    buchung_checkKontenplan.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung_checkKontenplan.AltGegenkonto), faktoren);

                    // Postings touching one of the three opening-balance accounts (general ledger,
                    // debtors, creditors) get posting key "7" and carry their amount as
                    // BetragSaldovortrag; all others get "4". KONTO must be numeric at this point.
                    if (Convert.ToInt64(buchung_checkKontenplan.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung_checkKontenplan.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung_checkKontenplan.BUCHUNGSSL = "7";
                        buchung_checkKontenplan.BetragSaldovortrag = buchung_checkKontenplan.BETRAG;
                    }
                    #region Saldokonten
                    else if (Convert.ToInt64(buchung_checkKontenplan.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung_checkKontenplan.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung_checkKontenplan.BUCHUNGSSL = "7";
                        buchung_checkKontenplan.BetragSaldovortrag = buchung_checkKontenplan.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung_checkKontenplan.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung_checkKontenplan.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung_checkKontenplan.BUCHUNGSSL = "7";
                        buchung_checkKontenplan.BetragSaldovortrag = buchung_checkKontenplan.BETRAG;
                    }
                    #endregion
                    else
                    {
                        buchung_checkKontenplan.BUCHUNGSSL = "4";
                    }

                    // Only lines that passed every step reach the list.
                    listeBuchung_checkKontenplan.Add(buchung_checkKontenplan);
                }
                catch (Exception ex)
                {
                    if (buchung_checkKontenplan.ErrorResult(ex, i).ToString() == DialogResult.OK.ToString())
                        continue;
                    else
                        return;
                }
            }

            // All collected postings are handed over in one call.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(listeBuchung_checkKontenplan, faktoren);
        }

        /// <summary>
        /// Resolves a document id to a file name through the document-name list: the first row
        /// after the header whose column 1 equals the id supplies column 26, which is cleaned for
        /// use as a file name. The result is kept only if it ends in "pdf" or "tif", case ignored;
        /// otherwise an empty string is returned. When no row matches, the id itself is tested
        /// against those endings.
        /// </summary>
        private string BelegeKonvertieren(string tempBelege, Faktoren faktoren, List<string> listeOriginalBelegeNamen)
        {
            string FremdID = tempBelege;

            // Row 0 is treated as header and never matched.
            for (int i = 1; i < listeOriginalBelegeNamen.Count; i++)
            {
                string[] strInhalt = listeOriginalBelegeNamen[i].Split(';');
                #region Formfeed
                try
                {
                    // The id is compared with the text of column 1 as read; rows with too few
                    // columns throw and are passed over by the catch.
                    if (FremdID == strInhalt[1])
                    {
                        #region Pfad nur = Name
                        // Column 26 is cleaned: closing parentheses are removed, ä and ü and
                        // several longer character sequences are replaced by one to three
                        // underscores, and spaces become underscores. Example: "Rechnung (1).pdf"
                        // becomes "Rechnung_(1.pdf".
                        FremdID = strInhalt[26].Replace("\"", "");

                        FremdID = FremdID.Replace(")", "");
                        FremdID = FremdID.Replace("ä", "_");
                        FremdID = FremdID.Replace("ü", "_");
                        FremdID = FremdID.Replace("ÃƒÂ¤", "__");
                        FremdID = FremdID.Replace("ÃƒÂ¼", "__");
                        FremdID = FremdID.Replace("ÃƒÂ¶", "__");
                        FremdID = FremdID.Replace("ÃƒÂŸ", "__");
                        FremdID = FremdID.Replace("Ã¤", "_");
                        FremdID = FremdID.Replace("Ã¢Â‚Â¬", "___");
                        FremdID = FremdID.Replace(" ", "_");
                        #endregion
                        break;
                    }
                }
                catch (Exception)
                {
                    continue;
                }
                #endregion
            }

            // Only names ending in pdf or tif are returned; the storage-setting checks below leave
            // the name unchanged.
            if (FremdID.ToLower().EndsWith("pdf") || FremdID.ToLower().EndsWith("tif"))
            {
                if (FremdID.ToLower().Contains("pdf"))
                {
                    if (faktoren.Dokumente_SBA == 1)
                    {
                    }
                    else if (faktoren.Dokumente_Filesystem == 1)
                    {
                        if (faktoren.ZalvoVo == "Addison")
                        {
                        }
                        else if (faktoren.ZalvoVo == "Akte")
                        {
                        }
                    }
                    else if (faktoren.Dokumente_Docuware == 1)
                    {
                    }
                }
                else if (FremdID.ToLower().Contains("tif"))
                {
                    if (faktoren.Dokumente_SBA == 1)
                    {
                    }
                    else if (faktoren.Dokumente_Filesystem == 1)
                    {
                        if (faktoren.ZalvoVo == "Addison")
                        {
                        }
                        else if (faktoren.ZalvoVo == "Akte")
                        {
                        }
                    }
                    else if (faktoren.Dokumente_Docuware == 1)
                    {
                    }
                }
                else if (faktoren.Dokumente_SBA != 1 & faktoren.Dokumente_Filesystem != 1 && faktoren.Dokumente_Docuware == 1)
                {
                }
            }
            else
            {
                FremdID = "";
            }
            return FremdID;
        }
        
        #endregion

        #region Methoden im Konvertierunngsprozess: Buchungen aus Saldenliste

        /// <summary>
        /// Builds summary postings from susa_0.csv instead of the journal, writing them straight
        /// into ListeBuchung. Per account there are up to three: an opening-balance posting with
        /// key "7" in fiscal month 1, and with key "4" one posting each for the annual debit and
        /// the annual credit against the clearing account. Example: account 1200 with opening 1000
        /// (not "P"), debit 300 and credit 100 gives +1000 against the general-ledger opening
        /// account, and +300 and -100 against the clearing account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> tempListeStammSachKonten = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            long index = -1;

            foreach (var Tagmanager in tempListeStammSachKonten)
            {
                index++;
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                int dummyInt = 0;
                // qz never changes, so every posting here belongs to booking circle 0.
                int qz = 0;
                string TempSachkontoNr = string.Empty;
                string TempDebitorenNr = string.Empty;
                string TempUnterkontoNr = string.Empty;

                try
                {
                    #region Ermittlung: Datenfelder

                    #region Konto/Gegenkonto

                    // Account handling matches Buchungen: normalise, run SkipKonto_Check, convert,
                    // and send rejected accounts to the notice list.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO_NR", out dummyInt))
                    {
                        buchung.AltKonto = Tagmanager[dummyInt].Replace("\"", "");

                        if (Double.TryParse(buchung.AltKonto, out double result))
                        {
                            buchung.AltKonto = result.ToString();
                        }

                        bool skipkonto_KTO = false;
                        if (double.TryParse(buchung.AltKonto, out Double result1))
                        {
                            skipkonto_KTO = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipkonto_KTO = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        //Prüfung auf Übernahme Konto
                        if (skipkonto_KTO == true)
                            continue;

                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }


                        // Source number, converted number and sub-account are kept aside, because
                        // each posting below starts from a fresh Buchung and needs them again.
                        TempSachkontoNr = buchung.AltKonto;
                        TempDebitorenNr = buchung.KONTO;
                        TempUnterkontoNr = buchung.UKONTO_KONTO;

                        // Rows of the three opening-balance accounts themselves produce no
                        // postings.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            continue;
                        }
                    }
                    else
                        continue;
                    #endregion

                    #region Betrag
                    // Same opening-balance rule as in Konten: an unconvertible value counts as 0,
                    // and "P" makes the amount negative.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("EB_WERT", out dummyInt))
                    {
                        try
                        {
                            saldo.EbSaldo = Convert.ToDouble(Tagmanager[dummyInt].Replace("\"", ""));
                        }
                        catch (Exception)
                        {
                            saldo.EbSaldo = 0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("AKTIV_PASSIV", out dummyInt))
                    {
                        saldo.VorzeichenEB = Tagmanager[dummyInt].Replace("\"", "");

                        if (saldo.VorzeichenEB == "P")
                        {
                            saldo.EbHaben = saldo.EbSaldo;
                            saldo.EbSaldo *= -1;
                        }
                        else
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }
                    }

                    // An opening posting is created only for a non-zero opening balance.
                    if (saldo.EbSaldo != 0.00)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = qz;
                        buchung.BUCHUNGSSL = "7";
                        buchung.AltKonto = TempSachkontoNr;
                        buchung.KONTO = TempDebitorenNr;
                        buchung.UKONTO_KONTO = TempUnterkontoNr;

                        #region Vereinfachung SKR-Jahr-Gegenkonto

                        // The opening posting's counter account follows the source range: up to
                        // the general-ledger end (with Multiplikator_Sachkonten) the
                        // general-ledger opening account, inside the debtor range (with
                        // Multiplikator_Personenkonten) the debtor one, otherwise the creditor
                        // one.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                            && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        #endregion

                        buchung.BETRAG = saldo.EbSaldo;

                        // Opening postings are dated in fiscal month 1 through
                        // faktoren.BuchungsMonat; document date equals posting date, and the
                        // document number is account and month, e.g. "1200_1".
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }


                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_SOLL", out dummyInt))
                    {
                        saldo.JvkzSoll = Convert.ToDouble(Tagmanager[dummyInt].Replace("\"", ""));
                        // The debit posting carries the annual debit total with positive sign.
                        if (saldo.JvkzSoll != 0.00)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = qz;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = TempSachkontoNr;
                            buchung.KONTO = TempDebitorenNr;
                            buchung.UKONTO_KONTO = TempUnterkontoNr;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.JvkzSoll;

                            // The month comes from Saldo_LetzterMonat_WjMonat, given the fresh
                            // posting's month; the document number is again account plus month.
                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("JVZ_HABEN", out dummyInt))
                    {
                        saldo.JvkZHaben = Convert.ToDouble(Tagmanager[dummyInt].Replace("\"", ""));
                        if (saldo.JvkZHaben != 0.00)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = qz;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = TempSachkontoNr;
                            buchung.KONTO = TempDebitorenNr;
                            buchung.UKONTO_KONTO = TempUnterkontoNr;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The credit posting carries the annual credit total with negative
                            // sign: credit 100 becomes -100.
                            buchung.BETRAG = saldo.JvkZHaben * -1;

                            buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        }
                    }

                    #endregion

                }
                catch (Exception ex)
                {
                    // OK skips the row, any other answer ends the method; postings already added
                    // to ListeBuchung stay there.
                    if (buchung.ErrorResult(ex, index).ToString() == DialogResult.OK.ToString())
                        continue;
                    else
                        return;
                }
                #endregion
            }

            tempListeStammSachKonten.Clear();
        }

        #endregion

        #region Methoden im Konvertierunngsprozess: Anlagenbuchhaltung

        /// <summary>
        /// Creates fixed-asset master records, their development for the year and a carry-forward
        /// movement. For each master row the first development row with the same id (column 1)
        /// supplies acquisition cost, depreciation and transfers. Assets with neither opening cost
        /// nor additions are left out of all three lists.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            #region Allgemein

            StringReader strReader;

            #endregion

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Datensatz
                string[] TempDaten;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();

                try
                {
                    // Quote-aware parse first, plain semicolon split as fallback; every asset pass
                    // below opens its rows the same way.
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = true;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = false;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                try
                {
                    #region wirtschaftsgut
                    wirtschaftsgut.Buchungskreis = 0;

                    // Master columns: 1 id, also used as inventory number, 2 description, 3
                    // account, 4 acquisition date, 5 depreciation method, 7 depreciation start, 8
                    // useful life in months, 13 special depreciation text.
                    wirtschaftsgut.WgId = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.Inventarnummer = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.InventarBezeichnung = TempDaten[2].Replace("\"", "");
                    long TempSachkontoNr = Convert.ToInt64(TempDaten[3].Replace("\"", ""));
                    // The account is converted into the target chart; a sub-account after a dot
                    // is dropped, and the rest must be numeric, or Convert.ToInt64 throws and the
                    // asset goes to the error dialog.
                    string[] tempKonto = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(TempSachkontoNr), faktoren.KrWechselAktiv).Split('.');
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(tempKonto[0]);

                    // NEU_KontoNummernErweiternKonto receives the converted account and faktoren.
                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    wirtschaftsgut.AKHKDatum = TempDaten[4].Replace("\"", "");
                    wirtschaftsgut.Afa_Art = TempDaten[5].Replace("\"", "");
                    // The method text is turned into codes by substring replacement: empty gives
                    // "80", "Linear" and "Gebäude-linear" give "1", "GWG-Vollabschreibung" gives
                    // "4", "Geom.-degressiv" gives "2"; unknown text passes through unchanged.
                    if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                        wirtschaftsgut.Afa_Art = "80";
                    else
                    {
                        wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("Linear", "1");
                        wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("GWG-Vollabschreibung", "4");
                        wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("Geom.-degressiv", "2");
                        wirtschaftsgut.Afa_Art = wirtschaftsgut.Afa_Art.Replace("Gebäude-linear", "1");
                    }
                    wirtschaftsgut.Afa_BeginnDatum = TempDaten[7].Replace("\"", "");
                    // A given depreciation start that differs from the acquisition date replaces
                    // it; both must then be valid dates, or the conversion throws.
                    if (!(string.IsNullOrEmpty(TempDaten[7].Replace("\"", ""))) && Convert.ToDateTime(wirtschaftsgut.Afa_BeginnDatum) != Convert.ToDateTime(wirtschaftsgut.AKHKDatum))
                    {
                        wirtschaftsgut.AKHKDatum = wirtschaftsgut.Afa_BeginnDatum;
                    }
                    // The useful life must be a whole number of months, or the asset goes to the
                    // error dialog.
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(TempDaten[8].Replace("\"", ""));
                    wirtschaftsgut.SAfaArtText = TempDaten[13].Replace("\"", "");

                    // Development columns: 2 cost at year start, 3 additions, 4 disposals, 5
                    // transfers, 6 cost at year end, 7 depreciation at year start, 8 depreciation
                    // of the year, 9 depreciation on disposals, 11 depreciation at year end, 12
                    // and 13 special depreciation. Only the first row with the asset's id is used.
                    for (int j = 0; j < listeOriginalAnlagenEntwicklung.Count; j++)
                    {
                        if (wirtschaftsgut.WgId == (listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(1).Replace("\"", "")))
                        {
                            wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(2).Replace("\"", ""));
                            wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(6).Replace("\"", ""));
                            inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(7).Replace("\"", ""));
                            Double Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));



                            if (wirtschaftsgut.AKHKBeginnWj == 0)
                            {
                                inventarentwicklung.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));
                            }

                            inventarentwicklung.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));
                            inventarentwicklung.Afa_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(9).Replace("\"", ""));
                            inventarentwicklung.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(11).Replace("\"", ""));
                            inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(3).Replace("\"", ""));
                            inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(4).Replace("\"", ""));
                            inventarentwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(5).Replace("\"", ""));
                            // A negative transfer moves to Akhk_UmbuchungMinus and the plus side
                            // becomes 0.
                            if (inventarentwicklung.Akhk_UmbuchungPlus < 0)
                            {
                                inventarentwicklung.Akhk_UmbuchungMinus = inventarentwicklung.Akhk_UmbuchungPlus;
                                inventarentwicklung.Akhk_UmbuchungPlus = 0;
                            }

                            // Book values are cost minus accumulated depreciation, rounded to
                            // cents. Example: cost 10000 and depreciation 4000 at start give 6000;
                            // 10000 and 6000 at year end give 4000. With a disposal,
                            // Buchwert_Abgang is the opening value minus the year's depreciation:
                            // 6000 − 2000 = 4000.
                            Double tempBuchwert_BeginnWj = Math.Round((wirtschaftsgut.AKHKBeginnWj - inventarentwicklung.Afa_BeginnWj), 2);

                            inventarentwicklung.Buchwert_BeginnWj = tempBuchwert_BeginnWj;
                            inventarentwicklung.Buchwert_EndeWj = Math.Round((wirtschaftsgut.AKHKEndeWj - inventarentwicklung.Afa_EndeWj), 2);

                            if (inventarentwicklung.Akhk_Abgang != 0)
                            {
                                inventarentwicklung.Buchwert_Abgang = tempBuchwert_BeginnWj - Afa_Zugang;
                            }

                            inventarentwicklung.Buchwert_Afa = Afa_Zugang;

                            // NAfaVj holds the accumulated depreciation at year start and
                            // StWertWjBeg the opening book value; special depreciation is read
                            // only when a special depreciation text is present.
                            wirtschaftsgut.NAfaVj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(7).Replace("\"", ""));
                            wirtschaftsgut.StWertWjBeg = tempBuchwert_BeginnWj;
                            wirtschaftsgut.NAfaWjEnd = inventarentwicklung.Afa_EndeWj;

                            if (wirtschaftsgut.SAfaArtText != "")
                            {
                                wirtschaftsgut.SAfaGes = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(12).Replace("\"", ""));
                                wirtschaftsgut.SAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(13).Replace("\"", ""));
                            }
                            break;
                        }
                    }
                    // No opening cost and no additions, which is also the case when no development
                    // row matched: the asset is skipped.
                    if (wirtschaftsgut.AKHKBeginnWj == 0 && inventarentwicklung.Akhk_Zugang == 0)
                    {
                        continue;
                    }
                    // Residual value 1 and fixed "1" flags for method switch, depreciation amount,
                    // rounding and VAT object.
                    wirtschaftsgut.Restwert = 1;

                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";
                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";
                    #endregion

                    #region Inventarentwicklung
                    // The development record repeats the master data; the remaining life is set to
                    // the full useful life.
                    inventarentwicklung.Buchungskreis = 0;
                    inventarentwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarentwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarentwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarentwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarentwicklung.GesRestNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarentwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarentwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarentwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;
                    inventarentwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    #endregion

                    #region Hinweisfelder
                    inventarentwicklung.UstObjekt = "1";
                    #endregion

                    // Master and development records are added as a pair; the carry-forward below
                    // depends on opening cost.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wirtschaftsgut);

                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung);


                    #region Bewegung neu

                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.Inventarnummer;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarbewegung.BewegArtNr = "100";
                    inventarbewegung.BewegArtText = "\"Vortrag\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";
                    inventarbewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();
                    inventarbewegung.AhkBetrag = wirtschaftsgut.AKHKBeginnWj.ToString();
                    // The carry-forward (type 100, dated at fiscal-year start) holds opening cost,
                    // opening book value and their difference as accumulated depreciation, e.g.
                    // 10000, 6000 and 4000. Assets without opening cost, i.e. acquired this year,
                    // get none.
                    inventarbewegung.NAfa = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg;
                    if (Convert.ToDouble(inventarbewegung.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                    }
                    #endregion
                }
                catch (Exception ex)
                {

                    // OK moves on to the next asset, Cancel ends this pass; DatenEinlesen still
                    // runs the following passes.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine +
                                        "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                                "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine +
                                Environment.NewLine + Environment.NewLine + ex.Message
                                ,
                                "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }
                        case DialogResult.Cancel:
                            {
                                return;
                            }
                    }
                }

            }
        }

        /// <summary>
        /// Adds one normal-depreciation movement (type 7000, dated at fiscal-year end) per master
        /// row, with the year's depreciation from development column 8, the opening cost as basis
        /// and the full useful life as remaining life. This pass has no skip rule, so assets left
        /// out by AnlagenbuchhaltungStamm still get a movement here.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            #region Allgemein

            StringReader strReader;

            #endregion

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Datensatz
                string[] TempDaten;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();

                try
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = true;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = false;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                try
                {
                    #region wirtschaftsgut
                    wirtschaftsgut.Buchungskreis = 0;
                    wirtschaftsgut.WgId = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.Inventarnummer = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.InventarBezeichnung = TempDaten[2].Replace("\"", "");
                    wirtschaftsgut.AKHKDatum = TempDaten[4].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = TempDaten[7].Replace("\"", "");
                    // As in the master pass, a differing depreciation start replaces the
                    // acquisition date; both must then be valid dates.
                    if (!(string.IsNullOrEmpty(TempDaten[7].Replace("\"", ""))) && Convert.ToDateTime(wirtschaftsgut.Afa_BeginnDatum) != Convert.ToDateTime(wirtschaftsgut.AKHKDatum))
                    {
                        wirtschaftsgut.AKHKDatum = wirtschaftsgut.Afa_BeginnDatum;
                    }
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(TempDaten[8].Replace("\"", ""));

                    for (int j = 0; j < listeOriginalAnlagenEntwicklung.Count; j++)
                    {
                        if (wirtschaftsgut.WgId == (listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(1).Replace("\"", "")))
                        {
                            wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(2).Replace("\"", ""));
                            inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(7).Replace("\"", ""));
                            inventarentwicklung.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));
                            inventarentwicklung.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(11).Replace("\"", ""));

                            double tempBuchwert_BeginnWj = Math.Round((wirtschaftsgut.AKHKBeginnWj - inventarentwicklung.Afa_BeginnWj), 2);

                            wirtschaftsgut.StWertWjBeg = tempBuchwert_BeginnWj;
                            wirtschaftsgut.NAfaWjEnd = inventarentwicklung.Afa_EndeWj;
                            break;
                        }
                    }
                    #endregion

                    #region Bewegung Normal-Afa

                    // Basis of the depreciation is the opening cost, with the full useful life in
                    // months as remaining life.
                    inventarbewegung.Bmgl = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarbewegung.BmglRestNd = wirtschaftsgut.NutzungsdauerMonate.ToString();
                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.Inventarnummer;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarbewegung.BewegArtNr = "7000";
                    inventarbewegung.BewegArtText = "\"Normal-Afa\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";
                    // Stock value and cost stay empty; this movement carries only depreciation.
                    inventarbewegung.StWert = string.Empty;
                    inventarbewegung.AhkBetrag = string.Empty;
                    inventarbewegung.NAfa = inventarentwicklung.Afa_Zugang;

                    long TempSachkontoNr = Convert.ToInt64(TempDaten[3].Replace("\"", ""));
                    // The account is converted into the target chart and passed with
                    // KrWechselAktiv and Multiplikator_Sachkonten to KontoNummernErweitern.
                    string[] tempKonto = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(TempSachkontoNr), faktoren.KrWechselAktiv).Split('.');
                    inventarbewegung.KontoNrNeu = Convert.ToInt64(tempKonto[0]);
                    inventarbewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarbewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);                  
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);


                    #endregion
                }
                catch (Exception ex)
                {

                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine +
                                        "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                                "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine +
                                Environment.NewLine + Environment.NewLine + ex.Message
                                ,
                                "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }
                        case DialogResult.Cancel:
                            {
                                return;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Adds an addition movement (type 1300, dated at fiscal-year start, stock value 0) for
        /// each asset with additions in development column 3, and raises
        /// faktoren.Anzahl_Inventar_Zugang by one per movement. The year's depreciation goes with
        /// it only when the asset had no opening cost. Example: opening cost 0, additions 1200,
        /// depreciation 200 give cost 1200 and depreciation 200.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Allgemein

            StringReader strReader;

            #endregion

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Datensatz
                string[] TempDaten;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();

                try
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = true;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = false;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                try
                {
                    #region wirtschaftsgut
                    wirtschaftsgut.Buchungskreis = 0;
                    wirtschaftsgut.WgId = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.Inventarnummer = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.InventarBezeichnung = TempDaten[2].Replace("\"", "");
                    wirtschaftsgut.AKHKDatum = TempDaten[4].Replace("\"", "");

                    for (int j = 0; j < listeOriginalAnlagenEntwicklung.Count; j++)
                    {
                        if (wirtschaftsgut.WgId == (listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(1).Replace("\"", "")))
                        {
                            wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(2).Replace("\"", ""));
                            wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(6).Replace("\"", ""));
                            inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(7).Replace("\"", ""));
                            Double Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));

                            // For assets with opening cost Afa_Zugang is not read, so the addition
                            // carries no depreciation from this row.
                            if (wirtschaftsgut.AKHKBeginnWj == 0)
                            {
                                inventarentwicklung.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));
                            }
                            inventarentwicklung.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(11).Replace("\"", ""));
                            inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(3).Replace("\"", ""));

                            double tempBuchwert_BeginnWj = Math.Round((wirtschaftsgut.AKHKBeginnWj - inventarentwicklung.Afa_BeginnWj), 2);
                            wirtschaftsgut.StWertWjBeg = tempBuchwert_BeginnWj;
                            wirtschaftsgut.NAfaWjEnd = inventarentwicklung.Afa_EndeWj;
                            break;
                        }
                    }
                    #endregion

                    #region Bewegung Zugang

                    #region neu
                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.Inventarnummer;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarbewegung.BewegArtNr = "1300";
                    inventarbewegung.BewegArtText = "\"Teilzugang\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";
                    inventarbewegung.StWert = "0";
                    inventarbewegung.AhkBetrag = inventarentwicklung.Akhk_Zugang.ToString();
                    inventarbewegung.NAfa = inventarentwicklung.Afa_Zugang;
                    long TempSachkontoNr = Convert.ToInt64(TempDaten[3].Replace("\"", ""));

                    string[] tempKonto = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(TempSachkontoNr), faktoren.KrWechselAktiv).Split('.');
                    inventarbewegung.KontoNrNeu = Convert.ToInt64(tempKonto[0]);
                    {
                        inventarbewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarbewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                        // Assets without additions get no movement and are not counted.
                        if (inventarentwicklung.Akhk_Zugang != 0)
                        {
                            thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                            faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                        }
                    }
                    #endregion


                    #endregion
                }
                catch (Exception ex)
                {

                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine +
                                        "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                                "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine +
                                Environment.NewLine + Environment.NewLine + ex.Message
                                ,
                                "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }
                        case DialogResult.Cancel:
                            {
                                return;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Adds a full-disposal movement (type 4100, marked external) for each asset with a
        /// non-zero disposal amount and raises faktoren.Anzahl_Inventar_Abgang per movement. The
        /// amount comes from development column 4, replaced by movement-file column 12 with
        /// reversed sign when the first movement row with the asset's id has a date in column 2;
        /// that date also becomes the movement date.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, List<string> listeOriginalAnlagenBewegung,
            Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Allgemein

            StringReader strReader;

            #endregion

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Datensatz
                string[] TempDaten;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();

                try
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = true;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = false;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                try
                {
                    #region wirtschaftsgut
                    wirtschaftsgut.Buchungskreis = 0;
                    wirtschaftsgut.WgId = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.Inventarnummer = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.InventarBezeichnung = TempDaten[2].Replace("\"", "");
                    wirtschaftsgut.AKHKDatum = TempDaten[4].Replace("\"", "");
                    double Afa_Zugang = 0;

                    for (int j = 0; j < listeOriginalAnlagenEntwicklung.Count; j++)
                    {
                        if (wirtschaftsgut.WgId == (listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(1).Replace("\"", "")))
                        {
                            wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(2).Replace("\"", ""));
                            wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(6).Replace("\"", ""));
                            inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(7).Replace("\"", ""));
                            Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));
                            inventarentwicklung.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(9).Replace("\"", ""));
                            inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(4).Replace("\"", ""));

                            double tempBuchwert_BeginnWj = Math.Round((wirtschaftsgut.AKHKBeginnWj - inventarentwicklung.Afa_BeginnWj), 2);

                            wirtschaftsgut.StWertWjBeg = tempBuchwert_BeginnWj;
                            wirtschaftsgut.NAfaWjEnd = inventarentwicklung.Afa_EndeWj;
                            break;
                        }
                    }

                    // Only the first movement row with the asset's id is looked at; without a date
                    // there, the development amount stays and the movement date remains unset.
                    for (int j = 0; j < listeOriginalAnlagenBewegung.Count; j++)
                    {
                        if (wirtschaftsgut.WgId == (listeOriginalAnlagenBewegung[j].Split(';').ElementAt(1).Replace("\"", "")))
                        {
                            if ((listeOriginalAnlagenBewegung[j].Split(';').ElementAt(2).Replace("\"", "")) != "")
                            {
                                // Column 12 holds the disposal cost with the opposite sign: -10000
                                // becomes 10000.
                                inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenBewegung[j].Split(';').ElementAt(12).Replace("\"", "")) * -1;
                                inventarbewegung.BewegDatum = listeOriginalAnlagenBewegung[j].Split(';').ElementAt(2).Replace("\"", "");
                            }
                            break;
                        }
                    }
                    #endregion

                    #region Bewegung-Abgang

                    #region neu
                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.Inventarnummer;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = inventarbewegung.BewegDatum;
                    inventarbewegung.BewegArtNr = "4100";
                    inventarbewegung.BewegArtText = "\"Vollabgang\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "e";
                    // Book value at disposal is opening book value minus the year's depreciation,
                    // and the depreciation is opening plus the year's. Example: cost 10000,
                    // opening depreciation 4000 and year 1000 give StWert 5000 and NAfa 5000.
                    inventarbewegung.StWert = (wirtschaftsgut.StWertWjBeg - Afa_Zugang).ToString();
                    inventarbewegung.AhkBetrag = inventarentwicklung.Akhk_Abgang.ToString();
                    inventarbewegung.NAfa = (Afa_Zugang + inventarentwicklung.Afa_BeginnWj); //abgang

                    long TempSachkontoNr = Convert.ToInt64(TempDaten[3].Replace("\"", ""));
                    string[] tempKonto = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(TempSachkontoNr), faktoren.KrWechselAktiv).Split('.');
                    inventarbewegung.KontoNrNeu = Convert.ToInt64(tempKonto[0]);
                    {
                        inventarbewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarbewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                        // Only assets with a disposal amount get the movement and are counted.
                        if (inventarentwicklung.Akhk_Abgang != 0)
                        {
                            thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                            faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                        }
                    }

                    #endregion

                    #endregion
                }
                catch (Exception ex)
                {

                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine +
                                        "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                                "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                                "Meldung: " + Environment.NewLine + Environment.NewLine + ex.Message
                                ,
                                "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }
                        case DialogResult.Cancel:
                            {
                                return;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Adds one closing movement per master row, dated at fiscal-year end. An asset without
        /// disposal (development column 4 equal to 0) gets type 8000 with book value after the
        /// year's depreciation, opening cost and accumulated depreciation at year end; an asset
        /// with disposal gets type 8100 with all amounts 0. A master row without development row
        /// still gets a movement, with no movement type set by this method.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Allgemein

            StringReader strReader;

            #endregion

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                //Datensatz
                string[] TempDaten;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();

                try
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = true;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    using (TextFieldParser strReader2 = new TextFieldParser(strReader))
                    {
                        strReader2.Delimiters = new string[] { ";" };
                        strReader2.TextFieldType = FieldType.Delimited;
                        strReader2.HasFieldsEnclosedInQuotes = false;
                        TempDaten = strReader2.ReadFields();
                    }
                    strReader.Close();
                    strReader.Dispose();
                    strReader = null;
                }
                try
                {
                    #region wirtschaftsgut
                    wirtschaftsgut.Buchungskreis = 0;
                    wirtschaftsgut.WgId = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.Inventarnummer = TempDaten[1].Replace("\"", "");
                    wirtschaftsgut.InventarBezeichnung = TempDaten[2].Replace("\"", "");
                    wirtschaftsgut.AKHKDatum = TempDaten[4].Replace("\"", "");

                    for (int j = 0; j < listeOriginalAnlagenEntwicklung.Count; j++)
                    {
                        if (wirtschaftsgut.WgId == (listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(1).Replace("\"", "")))
                        {
                            wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(2).Replace("\"", ""));
                            inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(7).Replace("\"", ""));
                            inventarentwicklung.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(8).Replace("\"", ""));
                            inventarentwicklung.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(11).Replace("\"", ""));

                            double tempBuchwert_BeginnWj = Math.Round((wirtschaftsgut.AKHKBeginnWj - inventarentwicklung.Afa_BeginnWj), 2);

                            wirtschaftsgut.StWertWjBeg = tempBuchwert_BeginnWj;
                            wirtschaftsgut.NAfaWjEnd = inventarentwicklung.Afa_EndeWj;

                            // Example without disposal: cost 10000, opening depreciation 4000,
                            // depreciation of the year 1000 and year-end depreciation 5000 give
                            // StWert 5000, cost 10000 and NAfa 5000.
                            if (Convert.ToDouble(listeOriginalAnlagenEntwicklung[j].Split(';').ElementAt(4).Replace("\"", "")) == 0)
                            {
                                inventarbewegung.BewegArtNr = "8000";
                                inventarbewegung.BewegArtText = "\"Summe\"";
                                inventarbewegung.StWert = (wirtschaftsgut.StWertWjBeg - inventarentwicklung.Afa_Zugang).ToString();
                                inventarbewegung.AhkBetrag = wirtschaftsgut.AKHKBeginnWj.ToString();
                                inventarbewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                                inventarbewegung.SAfa = 0;
                                inventarbewegung.FoerderErst = string.Empty;
                            }
                            else
                            {
                                // With a disposal the closing movement carries zeros and
                                // FoerderErst "0".
                                inventarbewegung.BewegArtNr = "8100";
                                inventarbewegung.BewegArtText = "\"Abgang\"";
                                inventarbewegung.StWert = "0";
                                inventarbewegung.AhkBetrag = "0";
                                inventarbewegung.NAfa = 0;
                                inventarbewegung.FoerderErst = "0";
                            }
                            break;
                        }
                    }
                    #endregion

                    #region Bewegung-Summe neu
                    // Common fields; movement type and amounts come from the branch chosen above.
                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.Inventarnummer;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarbewegung.BewegArtNr = inventarbewegung.BewegArtNr;
                    inventarbewegung.BewegArtText = inventarbewegung.BewegArtText;
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";
                    inventarbewegung.StWert = inventarbewegung.StWert;
                    inventarbewegung.AhkBetrag = inventarbewegung.AhkBetrag;
                    inventarbewegung.NAfa = inventarbewegung.NAfa;
                    long TempSachkontoNr = Convert.ToInt64(TempDaten[3].Replace("\"", ""));
                    string[] tempKonto = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(TempSachkontoNr), faktoren.KrWechselAktiv).Split('.');
                    inventarbewegung.KontoNrNeu = Convert.ToInt64(tempKonto[0]);
                    {
                        inventarbewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarbewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                    }
                    #endregion
                }
                catch (Exception ex)
                {

                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine +
                                        "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                                "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine +
                                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + ex.Message
                                ,
                                "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }
                        case DialogResult.Cancel:
                            {
                                return;
                            }
                    }
                }
            }
        }

        #endregion
    }
}
