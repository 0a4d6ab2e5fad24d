/*
 * Recognises a folder of semicolon-separated tax-audit text tables described by an index.xml, and
 * turns it into a client record, account master lists and booking lines for the converter. The
 * host first asks CanConvert whether the required files are present and reads the fixed dialog
 * flags. MandantenstammAusWirtschaftsjahr then builds one Mandantenstamm from the index.xml
 * supplier data, a few standard-chart account numbers and an optional saved client file.
 * DatenEinlesen finds the tables, lets DatenfelderErmitteln map each table's column names to
 * positions, and runs the readers in a fixed order: ledger accounts, personal accounts, booking
 * headers, booking lines. The readers share those column maps on the import object, and the line
 * reader depends on the header dictionary filled just before it.
 */
using Microsoft.VisualBasic;
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using System.Xml;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    #region Micos

    /// <summary>
    /// Keeps only two pieces of state between runs, Dict_Beschriftungen and Dict_BuchungKopf. Every
    /// other result is written into the ThirdPartyProvidersImport, Mandantenstamm and Kontenrahmen
    /// objects passed in.
    /// </summary>
    public class Micos : IThirdPartyProvider
    {
       
        #region Datenfelder_Steuerung_oberer_DialogBereich - 2024

        /// <summary>
        /// Fixed preparation-type code reported to the host. It is a string, not a number, and it
        /// is the same for every instance.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "9090";

            }
        }

        /// <summary>
        /// Plain settable flags with no logic in this class; their values come from whoever uses
        /// the provider.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Cost-centre handling is switched on, which matches Buchungen: it fills KOST1, KOST2 and
        /// their GKOST copies from the Kostenstelle and Kostentraeger columns.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get
            {
                return true;

            }
        }

        /// <summary>
        /// Tax keys are not handled, and Buchungen reads no tax column.
        /// </summary>
        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;

            }
        }

        /// <summary>
        /// The Enabled/Checked pairs below fix each dialog option. Enabled false with Checked
        /// false, as for fixed assets here, leaves the option off and locked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return false;

            }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;

            }
        }

        /// <summary>
        /// Bookings start ticked and can be changed. The import itself checks
        /// faktoren.Chk_Buchungen before it takes the header file and the line file.
        /// </summary>
        public bool chk_Buchungen_Enabled
        {
            get
            {
                return true;

            }
        }

        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;

            }
        }

        /// <summary>
        /// Debtors start ticked. In DatenEinlesen only faktoren.Chk_Debitoren gates the
        /// personal-account file, and that one file yields both debtors and creditors.
        /// </summary>
        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;

            }
        }

        public bool chk_Debitoren_Checked
        {
            get
            {
                return true;

            }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;

            }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;

            }
        }

        /// <summary>
        /// Creditors are not read from a file of their own. They come out of the same
        /// personal-account rows, which Personenkonten splits by the DebitorKreditor column.
        /// </summary>
        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;

            }
        }

        public bool chk_Kreditoren_Checked
        {
            get
            {
                return true;

            }
        }

        /// <summary>
        /// Client data is ticked but locked, so this option always stays on.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get
            {
                return false;

            }
        }

        public bool chk_Mandant_Checked
        {
            get
            {
                return true;

            }
        }

        /// <summary>
        /// Open-item lists are off and locked; no open-item table is read in this class.
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get
            {
                return false;

            }
        }

        public bool chk_OpListen_Checked
        {
            get
            {
                return false;

            }
        }

        /// <summary>
        /// Ledger accounts are on; DatenEinlesen still checks faktoren.Chk_Sachkonten before it
        /// reads fibu_sachkonten.txt.
        /// </summary>
        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;

            }
        }

        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;

            }
        }

        /// <summary>
        /// Balance lists are on. DatenfelderErmitteln maps the columns of fibu_kontensalden.txt
        /// into Dict_Saldenliste, and CanConvert requires that file.
        /// </summary>
        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return true;

            }
        }

        public bool chk_SaldenListen_Checked
        {
            get
            {
                return true;

            }
        }

        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;

            }
        }

        /// <summary>
        /// Free fields are used. Buchungen stores the booking type in BU_FREIESFELD10, and the raw
        /// and converted contra account in BU_FREIESFELD1 and BU_FREIESFELD2.
        /// </summary>
        public bool FreieFelder
        {
            get
            {
                return  true;

            }
        }

        /// <summary>
        /// Standard skip accounts are not turned on here. Personenkonten still fills
        /// kontenrahmen_Alt.dictSkipkonten with the collective accounts it reads.
        /// </summary>
        public bool skipKonten_Standard
        {
            get
            {
                return false;

            }
        }

        public bool Praefix_Freischalten
        {
            get
            {
                return false;

            }
        }

        #endregion

        #region Personenkonten - 2024

        /// <summary>
        /// All prefix options are off and locked, and both prefix values are zero. Personal account
        /// numbers are widened instead by faktoren.Multiplikator_Personenkonten in Personenkonten.
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return false;

            }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;

            }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;

            }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return false;

            }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 0;

            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 0;

            }
        }

        #endregion

        #region Konstante Variablen

        #region Allgemeine Defaults
        /// <summary>
        /// Windows code page 1252 is used for every read in this class, through both
        /// File.ReadAllLines and Faktoren.PrepareData. Changing it changes how umlauts in names and
        /// texts are decoded, including the match on saldovorträge sachkonten.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #endregion

        #endregion

        #region Listen - 2024

        /// <summary>
        /// Returns ToString(), which for this class is the full type name. Callers here take
        /// Split('.').Last(), so TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Micos yields
        /// Micos as the provider name.
        /// </summary>
        public string NameDerKlasse
        {

            get
            {

                return this.ToString();
            }
        }

        /// <summary>
        /// Accepts the export only when the given paths include all four of fibu_buchungen.txt,
        /// fibu_sachkonten.txt, fibu_kontensalden.txt and index.xml, comparing file names in lower
        /// case. An empty list returns false, and duplicates change nothing. The personal-account
        /// and booking-header files are not required; DatenEinlesen simply skips their readers when
        /// they are absent.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {

            string file_1 = "fibu_buchungen.txt";
            string file_2 = "fibu_sachkonten.txt";
            string file_4 = "fibu_kontensalden.txt";

            string file_index = "index.xml";

            // Each flag records that one required name was seen. The order of the paths does not
            // matter.
            bool FB = false;
            bool FSK = false;
            bool FDK = false;

            bool index = false;

            foreach (var p in FremdanbieterInfos)
            {
                // FileInfo is used only to take the file name from the path; no check is made that
                // the file exists.
                FileInfo fi = new System.IO.FileInfo(p);



                if (fi.Name.ToLower().Equals(file_1))
                {
                    FB = true;
                }
                if (fi.Name.ToLower().Equals(file_2))
                {
                    FSK = true;
                }
                if (fi.Name.ToLower().Equals(file_4))
                {
                    FDK = true;
                }

                if (fi.Name.ToLower().Equals(file_index))
                {
                    index = true;
                }

            }

            // The non-short-circuit & works on plain bools here, so the result is the same as &&
            // over the four flags.
            return FB & FDK & FSK & index;
        }


        #region EmbeddedProvider - 2024

        /// <summary>
        /// Lists the provider names this class answers to; SetControls matches against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> liste = new List<string>();

            liste.Add("Micos");

            return liste;
        }

        #endregion

        #region EmbeddedProvider prüfen - 2024

        /// <summary>
        /// Returns true when ProviderName equals one of the EmbeddedProvider names exactly. The
        /// comparison is case-sensitive, so a differently cased or null name returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool IsInside = false;

            foreach (var i in EmbeddedProvider())
            {
                // Does item exist inside of FremdanbieterNamen?
                if (i == ProviderName)
                {
                    // Yes...
                    IsInside = true;

                    break;
                }
            }

            return IsInside;
        }

        #endregion

        #region MandantenstammAusWirtschaftJahres - 2024

        /// <summary>
        /// Builds a one-element list holding the client master record for the folder PathZeitraum.
        /// Failure exits also return one element, with an empty Mandantennummer, so callers can
        /// tell them apart without catching exceptions.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse Analyse = new TelroVo.Toolbox.Common.Parameter.Analyse();

            var liste = new List<Mandantenstamm>();

            FileInfo fi;

            #region Daten ermitteln

            Mandantenstamm M_S = new Mandantenstamm();

            // In manual mode, Analyse inspects the folder and sets M_S.Result. Any other mode
            // treats the folder as already recognised and sets Result to true.
            if (ErkennungArt == "manuell")
            {
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, M_S);
            }
            else
            {
                M_S.Result = true;
            }

            // A failed check returns early only when Analyse.ErrorResult yields OK. With any other
            // answer, control falls past the else branch to the client-file lookup, and the record
            // is still returned with Result false.
            if (M_S.Result == false)
            {
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    M_S.Mandantennummer = string.Empty;
                    liste.Add(M_S);

                    return liste;
                }
            }
            else
            {
                #region Anzahl GdPdU-Ordner prüfen

                List<string> FI = new List<string>();
                // Searches the whole tree for fibu_buchungen.txt. More than one match is reported
                // through Error_AnzahlJahre_Result with the match count and provider name, and the
                // record goes back with Result false and an empty client number.
                FI = System.IO.Directory.EnumerateFiles(PathZeitraum, "fibu_buchungen.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                if (FI.Count > 1)
                {
                    M_S.Error_AnzahlJahre_Result(FI.Count, NameDerKlasse.Split('.').Last()).ToString();

                    FI.Clear();
                    M_S.Mandantennummer = string.Empty;
                    M_S.Result = false;

                    liste.Add(M_S);
                    return liste;
                }

                #endregion

                #region Daten aus index.xml ermitteln

                try
                {
                    // The path of the first booking file is wrapped in a DirectoryInfo only to
                    // take its Parent, the folder that holds it; index.xml is looked for in that
                    // folder alone. With no booking file, FI[0] throws and the catch below shows
                    // the message.
                    System.IO.DirectoryInfo parent = new System.IO.DirectoryInfo(FI[0].ToString());
                    parent = parent.Parent;

                    string GdPdUIndex = string.Empty;
                    if (parent.Exists)
                    {
                        GdPdUIndex = parent.FullName;
                    }

                    List<string> files = System.IO.Directory.EnumerateFiles(GdPdUIndex, "index.xml", System.IO.SearchOption.TopDirectoryOnly).ToList();

                    foreach (string file in files)
                    {
                        fi = new FileInfo(file);
                        string namelocationGDPdU = fi.Directory.Name;

                        List<string> liste_Indexstrings = new List<string>();

                        XmlDocument doc = new XmlDocument();
                        // Load throws on malformed XML. That also ends in the message box below
                        // and leaves the supplier fields unset.
                        doc.Load(fi.FullName);

                        //DataSupplier
                        XmlNodeList nl_1 = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        //Liste für DataSupplier
                        for (int i = 0; i < nl_1.Count; i++)
                        {
                            // InnerXml keeps the child tags, and removing every slash turns the
                            // closing tags into copies of the opening ones. So
                            // <Name>A</Name><Location>B</Location><Comment>C</Comment> becomes
                            // <Name>A<Name><Location>B<Location><Comment>C<Comment>. Slashes
                            // inside the values are removed as well.
                            liste_Indexstrings.Add((nl_1[i].InnerXml.Replace("/", "")));
                        }


                        for (int y = 0; y < liste_Indexstrings.Count; y++)
                        {
                            string[] split_2 = { "<Name>", "<Location>", "<Comment>" };
                            // Splitting on the three tags gives empty, A, empty, B, empty, C,
                            // empty. The values therefore sit at indexes 1, 3 and 5, and any
                            // whitespace between elements only fills the even slots. This holds
                            // only while the elements appear in the order Name, Location, Comment.
                            string[] split_2_daten = liste_Indexstrings[y].Split(split_2, StringSplitOptions.None);

                            // InnerXml keeps an ampersand escaped as &amp;, which is rewritten to
                            // the word und. Line breaks inside the name become spaces.
                            string MName = split_2_daten[1].Replace("&amp;", "und").Replace("\r", " ").Replace("\n", " ");
                            string MLocation = split_2_daten[3];
                            string MComment = split_2_daten[5];


                            // When the index lists several suppliers, each one overwrites these
                            // fields, so the last supplier wins.
                            M_S.Name1 = MName;
                            M_S.Kurzbezeichnung = MName;
                            M_S.Ort = MLocation;
                            
                            // Path für Import IProvide
                            M_S.PathOriginalFibu = fi.DirectoryName;
                            // Provider für optionale Erkennung.
                            M_S.Provider = NameDerKlasse.Split('.').Last();

                         }

                    }

                }
                catch (Exception fehler)
                {
                    // Any failure while reading index.xml is shown as an information box, and
                    // processing goes on with the standard-chart step. The record keeps whatever
                    // fields were set before the failure.
                    MessageBox.Show(fehler.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                #endregion

                #region Ermitteln Zeile Kontoart ab SKR, Länge wird nur gesetzt

                try
                {
                    List<string> liste_buchungen = new List<string>();
                    List<string> liste_sachkonten = new List<string>();

                    // liste_buchungen here receives the paths of every fibu_sachkonten.txt below
                    // PathZeitraum, and only the first path is read.
                    liste_buchungen = System.IO.Directory.EnumerateFiles(PathZeitraum, "fibu_sachkonten.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (liste_buchungen.Count > 0)
                    {
                        // Fixed zero-based positions after splitting on semicolons: column 5 holds
                        // the description compared against a prefix, and column 2 supplies the
                        // account number. Quotes are stripped before either is used.
                        int split_eins = 5;
                        int split_zwei = 2;

                        string SKRB = string.Empty;
                        string SKRF = string.Empty;
                        string SKRG = string.Empty;
                        string SKRKD_LA = string.Empty;
                        string SKRSV = string.Empty;
                        string SKRVK = string.Empty;
                        string SKRVV = string.Empty;

                        // The whole ledger table is loaded at once with the class encoding. Each
                        // of the seven scans below walks it from the top.
                        liste_sachkonten = System.IO.File.ReadAllLines(liste_buchungen[0], encoding).ToList();
                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            // Each scan takes the first row whose lowered description starts with
                            // its prefix, here bank, and then stops. The Int64 round trip drops
                            // leading zeros, so 00001200 becomes 1200. A non-numeric number, or a
                            // row with fewer than six fields, throws and ends the whole block in
                            // the catch at its end, which shows a notice.
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                SKRB = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRB = Convert.ToString(Convert.ToInt64(SKRB));

                                break;
                            }
                        }

                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            // Same scan for the receivables prefix forderungen aus. Because the
                            // description is lowered first, a capitalised description still
                            // matches.
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                SKRF = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRF = Convert.ToString(Convert.ToInt64(SKRF));

                                break;
                            }
                        }

                        // Same scan for the cash-in-transit prefix geldtransit, stored in SKRG.
                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                SKRG = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRG = Convert.ToString(Convert.ToInt64(SKRG));

                                break;
                            }
                        }

                        // Same scan for the prefix kasse, stored in SKRKD_LA.
                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                SKRKD_LA = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRKD_LA = Convert.ToString(Convert.ToInt64(SKRKD_LA));

                                break;
                            }
                        }

                        // Same scan for the prefix edv, stored in SKRSV.
                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                SKRSV = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRSV = Convert.ToString(Convert.ToInt64(SKRSV));

                                break;
                            }
                        }

                        // Same scan for saldovorträge sachkonten, stored in SKRVV. The match
                        // depends on the ä being decoded correctly by the class encoding.
                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("saldovorträge sachkonten"))
                            {
                                SKRVV = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRVV = Convert.ToString(Convert.ToInt64(SKRVV));

                                break;
                            }
                        }

                        // Same scan for verbindlichkeiten aus, stored in SKRVK.
                        for (int sachkonto = 0; sachkonto < liste_sachkonten.Count; sachkonto++)
                        {
                            if (liste_sachkonten[sachkonto].Split(';').ElementAt(split_eins).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                SKRVK = liste_sachkonten[sachkonto].Split(';').ElementAt(split_zwei).Replace("\"", string.Empty);
                                SKRVK = Convert.ToString(Convert.ToInt64(SKRVK));

                                break;
                            }
                        }


                        // A prefix never found leaves its value as an empty string. The seven
                        // values go to SkrParameter in the order B, F, G, KD_LA, SV, VV, VK, which
                        // differs from the scan order, so any new value must be placed at the
                        // matching argument position.
                        M_S.SkrParameter(M_S, SKRB, SKRF, SKRG, SKRKD_LA, SKRSV, SKRVV, SKRVK);
                    }

                    // If Result is false at this point, the record goes back at once with an empty
                    // client number and the saved-client lookup is skipped.
                    if (M_S.Result == false)
                    {
                        M_S.Mandantennummer = string.Empty;
                        liste.Add(M_S);

                        return liste;
                    }

                    // A non-empty LaengePersonenkonten is marked as ermittelt in
                    // Art_Laenge_Personenkonten. When it is empty, that field is left unchanged.
                    if (!string.IsNullOrEmpty(M_S.LaengePersonenkonten))
                    {
                        M_S.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    

                    liste_buchungen.Clear();
                    liste_sachkonten.Clear();

                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

                #endregion
            }

            #region Ermitteln Mandantendatei

            // Any dtb_mandant2.csv below PathZeitraum is passed, with all its matches, to
            // MandantenstammGespeichert. This runs on every path that did not return early,
            // including a failed check that ErrorResult did not answer with OK.
            List<string> FI_daten_eins = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

            if (FI_daten_eins.Count > 0)
            {
                M_S.MandantenstammGespeichert(M_S, FI_daten_eins);
            }
            #endregion

            // Every earlier exit adds the record itself before returning, and this is the only add
            // on the normal path, so the list always holds exactly one element.
            liste.Add(M_S);

            #endregion

            return liste;
        }

        #endregion

        #region Datenbestand Import - 2024

        /// <summary>
        /// Entry point for the import. It resets Dict_Abgleich_Saldenliste, finds the text tables
        /// below faktoren.Path_Import, maps their columns, and then fills the master lists and the
        /// booking list on thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            FileInfo fi;
            string path_Micos_Sachkonten = string.Empty;
            string path_Micos_Personenkonten = string.Empty;
            string path_Micos_BuchungsKopf = string.Empty;
            string path_Micos_Buchungen = string.Empty;

            // Every .txt file in the whole tree is listed and matched by lowered file name; if the
            // same name occurs in several folders, the one enumerated last wins. A table whose
            // faktoren flag is off keeps an empty path, and its reader is skipped.
            List<string> dateien = System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            foreach (string dateipfad in dateien)
            {

                fi = new FileInfo(dateipfad);
                string dateiname = fi.Name.ToLower();

                if (dateiname.Equals(@"fibu_sachkonten.txt"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Micos_Sachkonten = fi.FullName;
                    }
                }

                else if (dateiname.Equals(@"fibu_personenkonten.txt"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Micos_Personenkonten = fi.FullName;
                    }
                }

                else if (dateiname.Equals(@"fibu_buchungen.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Micos_Buchungen = fi.FullName;
                    }
                }

                else if (dateiname.Equals(@"fibu_buchungskopf.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Micos_BuchungsKopf = fi.FullName;
                    }
                }
            }

            // The column maps must be built before any reader runs, because every field lookup
            // goes through the Dict_* maps filled here. It is called even when no table was
            // selected.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Readers run in dependency order. Personenkonten rebuilds
            // kontenrahmen_Alt.dictSkipkonten before Buchungen calls SkipKonto_Check on the same
            // Kontenrahmen. Buchungen_Kopfzeilen must fill Dict_BuchungKopf first, because
            // Buchungen drops every line whose BuchId has no header.
            if (!string.IsNullOrEmpty(path_Micos_Sachkonten))
            {
                Sachkonten(path_Micos_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_Micos_Personenkonten))
            {
                Personenkonten(path_Micos_Personenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Without a header file, Dict_BuchungKopf is not rebuilt and keeps whatever this
            // instance held before, which is empty on first use.
            if (!string.IsNullOrEmpty(path_Micos_BuchungsKopf))
            {
                Buchungen_Kopfzeilen(path_Micos_BuchungsKopf, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_Micos_Buchungen))
            {
                Buchungen(path_Micos_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        #endregion 

        #region Datenfelderbezeichnung einlesen - 2024

        /// <summary>
        /// Maps an account number to its short name. Sachkonten fills it, and the first name seen
        /// for each number is kept. It is a field, so entries from an earlier import on the same
        /// instance remain.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Reads the index.xml next to the first fibu_buchungen.txt and turns each table's column
        /// list into a name-to-position map, so the readers find fields by name rather than by
        /// fixed index. Positions count only those children of VariableLength that have a Name
        /// element, in document order.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string index = "index.xml";

            // Only the folder of the first booking file is used. With no booking file below
            // Path_Import nothing is loaded, and the five maps stay empty.
            List<string> files = System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "fibu_buchungen.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            if (files.Count > 0)
            {
                System.IO.DirectoryInfo parent = new System.IO.DirectoryInfo(files.First());
                parent = parent.Parent;

                if (System.IO.File.Exists(System.IO.Path.Combine(parent.FullName, index)))
                {
                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        doc.Load(System.IO.Path.Combine(parent.FullName, index));

                        XmlNode nd;
                        // The XPath //Media//Table selects every Table below any Media element.
                        // Each table is assigned to a map by whether its lowered URL text contains
                        // one of the five file names.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_sachkonten.txt"))
                            {
                                nd = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    // Worked example: a VariablePrimaryKey named BuchId, a child
                                    // without Name, and a VariableColumn named Betrag give BuchId
                                    // 0 and Betrag 1. The nameless child throws on InnerText, is
                                    // skipped by continue and does not advance i.
                                    foreach (XmlNode node_n in nd.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = node_n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // Add throws when a column name is listed twice. The outer
                                        // catch then moves on to the next table, leaving this map
                                        // with the columns read so far.
                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Personal-account columns fill Dict_Personenkonten by the same rule.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_personenkonten.txt"))
                            {
                                nd = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode node_n in nd.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = node_n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Personenkonten.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Booking-line columns fill Dict_Buchungen, which Buchungen reads.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_buchungen.txt"))
                            {
                                nd = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode node_n in nd.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = node_n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Buchungen.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Header-table columns go into Dict_Buchungen_Sachkonten, the map that
                            // Buchungen_Kopfzeilen reads.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_buchungskopf.txt"))
                            {
                                nd = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode node_n in nd.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = node_n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Balance-table columns fill Dict_Saldenliste. As the last block it
                            // has no continue, so an error simply ends this table.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_kontensalden.txt"))
                            {
                                nd = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode node_n in nd.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = node_n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Saldenliste.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                    catch (Exception noindex)
                    {
                        // A failure to load or walk index.xml is reported here, and the method
                        // still returns normally. DatenEinlesen then goes on to the readers with
                        // whatever maps were filled.
                        MessageBox.Show(noindex.Message + System.Environment.NewLine + System.Environment.NewLine +
                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
                         System.Environment.NewLine + System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                          "Index.xml",
                          MessageBoxButtons.OK,
                          MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // The maps stay empty here too. The personal-account and booking readers then
                    // skip every row, because no KontoNr column is found.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                                    "DatenfelderErmitteln", 
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error);
                }

                files.Clear();

            }
        }

        #endregion

        #region Sachkonten - 2024

        /// <summary>
        /// Reads the general ledger table into ListeStammSachkonten. Dotted converted numbers are
        /// split into a main account plus an entry in ListeStammUnterkonten, and each account's
        /// short name is recorded in Dict_Beschriftungen.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Faktoren.PrepareData splits each line on semicolons using the class encoding. The
            // positions in Dict_Sachkonten index into those arrays, and reihe counts every row so
            // error messages can name the failing one.
            List<string[]> datensatz = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int reihe = 0;

            foreach (string[] data in datensatz)
            {
                reihe++;
                Sachkonto Konto = new TelroVo.Toolbox.Common.Parameter.Sachkonto();
                Unterkonto UnterKonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();

                try
                {
                    Konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Konto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int position = new int();
                    double zahl = new double();

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KontoNr", out position))
                    {
                        // Quotes are stripped, and a numeric value is reformatted through double,
                        // so 00001200 becomes 1200 before the chart conversion. Non-numeric values
                        // pass through unchanged.
                        Konto.AltKonto = data[position].Replace("\"", "");

                        if (Double.TryParse(Konto.AltKonto, out double o_Konto2))
                        {
                            Konto.AltKonto = o_Konto2.ToString();
                        }

                        // Konverter_Konto_Sachkonten maps the old number to the target chart. A
                        // result that does not parse as a number is not imported: without a chart
                        // change the account is flagged Abgelehnt and listed for the user, and
                        // with a chart change it is dropped silently.
                        Konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Konto.AltKonto, faktoren.KrWechselAktiv);

                        if (!Double.TryParse(Konto.KONTO, out double o_Konto3))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                Konto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Konto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung1", out position))
                    {
                        Konto.KURZBEZ = data[position].Replace("\"", "");

                        Konto.BEZEICHNUNG = data[position].Replace("\"", "");

                        // A converted number with a dot, such as 1200.01, keeps 1200 as the
                        // account and passes 01 with the name to UnterkontoSachkontoErmitteln. The
                        // main account's names are then cleared. This split happens only when the
                        // Bezeichnung1 column exists.
                        string[] split_konto = Konto.KONTO.Split('.');
                        if (split_konto.Length > 1)
                        {
                            Konto.KONTO = split_konto[0];

                            UnterKonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, split_konto[1], Konto.BEZEICHNUNG, split_konto[0]);

                            Konto.KURZBEZ = string.Empty;
                            Konto.BEZEICHNUNG = string.Empty;

                        }
                    }

                    if (Double.TryParse(Konto.KONTO, out zahl))
                    {

                        // Number widening through Sachkonto_Nummern_Erweitern runs only for
                        // accounts that parse as numbers.
                        Konto.Sachkonto_Nummern_Erweitern(Konto, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Konto);

                    // The sub-account is kept only when its SATZARTUKTO came out as UK; an
                    // Unterkonto left untouched is discarded.
                    if (UnterKonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(UnterKonto);
                    }

                    // Prüfung ob Dict. mit Beschriftungen aus FiBu vorhanden ist.
                    if (!Dict_Beschriftungen.ContainsKey(Konto.KONTO))
                    {
                        Dict_Beschriftungen.Add(Konto.KONTO, Konto.KURZBEZ);
                    }
                }
                catch (Exception fehler)
                {
                    // ErrorResult asks about the failing row. OK skips the row and goes on; any
                    // other answer stops reading this table and also skips the sort below.
                    if (Konto.ErrorResult(fehler, reihe).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            datensatz.Clear();


            // Both lists are ordered numerically, so 900 comes before 1200. The sort needs every
            // kept KONTO to convert to Int64.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        #endregion

        #region Personenkonten - 2024

        /// <summary>
        /// Reads the personal-account table and splits the rows into debtors and creditors by the
        /// DebitorKreditor column. Every raw collective account number is collected in
        /// kontenrahmen_Alt.dictSkipkonten.
        /// </summary>
        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // dictSkipkonten gets a new empty instance on each call, so collective accounts from
            // an earlier run do not carry over.
            kontenrahmen_Alt.dictSkipkonten = new SortedDictionary<string, int>();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            List<string[]> datensatz = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int reihe = 0;

            foreach (string[] data in datensatz)
            {
                reihe++;
                Personenkonto Konto = new TelroVo.Toolbox.Common.Parameter.Personenkonto();

                try
                {
                    Konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Konto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int position = new int();

                    // Rows are skipped outright when the table has no KontoNr column.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("KontoNr", out position))
                    {
                        Konto.AltKonto = data[position].Replace("\"", "");

                        if (Double.TryParse(Konto.AltKonto, out double output))
                        {
                            Konto.AltKonto = output.ToString();
                        }

                        Konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Konto.AltKonto, faktoren.KrWechselAktiv);

                        // As for ledger accounts, a non-numeric converted number is listed as
                        // rejected only when there is no chart change; otherwise it is dropped
                        // silently.
                        if (!Double.TryParse(Konto.KONTO, out double o_Konto3))
                        {

                            if (!faktoren.KrWechselAktiv)
                            {
                                Konto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Konto);
                                continue;
                            }

                            continue;
                        }

                        // A multiplier above 1 widens the number, so 10001 with factor 10 becomes
                        // 100010. This happens before the range test, which therefore checks the
                        // widened value.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Konto.KONTO = Convert.ToString(Convert.ToInt64(Konto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // A number below the first debtor number or above the last creditor number
                        // triggers Error_Multiplizieren_Vor_Deb_Kred. OK lists the account for the
                        // user and continues; any other answer stops the whole table and skips the
                        // final sort.
                        if (Convert.ToInt64(Konto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Konto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (Konto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Konto);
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




                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name1", out position))
                    {
                        Konto.BEZEICHNUNG = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name2", out position))
                    {
                        Konto.BEZEICHNUNG2 = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Kurzbezeichnung", out position))
                    {
                        Konto.KURZBEZ = data[position].Replace("\"", "");
                    }

                    // The short name falls back to Name1 when Kurzbezeichnung is missing or empty.
                    if (string.IsNullOrEmpty(Konto.KURZBEZ))
                    {
                        Konto.KURZBEZ = Konto.BEZEICHNUNG;
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("DebitorKreditor", out position))
                    {
                        Konto.PersonenArt = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Strasse", out position))
                    {
                        // The street value joins the Strasse column with the column right after it
                        // in file order, separated by a space. A row that ends at Strasse throws
                        // and goes to ErrorResult.
                        Konto.STRASSE = data[position].Replace("\"", "") + " " + data[position + 1].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Postleitzahl", out position))
                    {
                        Konto.PLZ = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Ort", out position))
                    {
                        Konto.ORT = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Staat", out position))
                    {
                        // Every DE in the value is replaced by D for LAND, while a two-letter
                        // value is also kept unchanged as LandIsoCode. So DE gives LAND D and
                        // LandIsoCode DE, and AT gives AT for both.
                        Konto.LAND = data[position].Replace("\"", "").Replace("DE", "D");

                        if (data[position].Replace("\"", "").Length == 2)
                        {
                            Konto.LandIsoCode = data[position].Replace("\"", "");
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("PostfachPostleitzahl", out position))
                    {
                        Konto.PLZPOSTFACH = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Postfach", out position))
                    {
                        Konto.POSTFACH = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("SammelKontoNr", out position))
                    {
                        Konto.VERDICHTKONTO = data[position].Replace("\"", "");

                        // The raw collective account, before any conversion, is stored in
                        // dictSkipkonten once. Duplicates are ignored, and the stored value is
                        // always 0.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Konto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(Konto.VERDICHTKONTO, 0);
                        }
                    }

                    // The collective account is then mapped to the target chart, and a dotted
                    // result keeps only the part before the dot. A non-empty value is widened
                    // through VerdichtungskontoErweitern, which needs it to convert to Int64.
                    Konto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Konto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    string[] split_sammelkonto = Konto.VERDICHTKONTO.Split('.');
                    if (split_sammelkonto.Length > 1)
                    {
                        Konto.VERDICHTKONTO = split_sammelkonto[0];
                    }

                    if (!string.IsNullOrEmpty(Konto.VERDICHTKONTO))
                    {
                        Konto.VerdichtungskontoErweitern(Convert.ToInt64(Konto.VERDICHTKONTO), faktoren);
                    }

                    // Only a lowered value of d makes a debtor; any other non-null value,
                    // including an empty one, makes a creditor.
                    if (Konto.PersonenArt.ToLower() == "d")
                    {
                        Konto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(Konto);
                    }
                    else
                    {
                        Konto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(Konto);

                    }

                }
                catch (Exception fehler)
                {
                    // Same ErrorResult handling as for ledger accounts: OK skips the row, any
                    // other answer ends the table without sorting.
                    if (Konto.ErrorResult(fehler, reihe).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            datensatz.Clear();
            // Both lists are ordered numerically by KONTO, which must convert to Int64.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        #endregion

        #region BuchungenKopfzeilen - 2024

        /// <summary>
        /// Maps BuchId to its header record. Buchungen reads it to complete each booking line, and
        /// it is rebuilt each time Buchungen_Kopfzeilen runs.
        /// </summary>
        private Dictionary<string, Buchung> Dict_BuchungKopf = new Dictionary<string, Buchung>();
        /// <summary>
        /// Reads the booking header table into Dict_BuchungKopf, taking column positions from
        /// Dict_Buchungen_Sachkonten. A row that throws is reported with its row number.
        /// </summary>
        private void Buchungen_Kopfzeilen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dict_BuchungKopf = new Dictionary<string, Buchung>();

            List<string[]> datensatz = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int reihe = 0;

            foreach (string[] data in datensatz)
            {
                reihe++;
                Buchung Buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int position = new int();

                    // The raw Buchungsart goes into BU_FREIESFELD10, which Buchungen later
                    // compares with op-restposten.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsart", out position))
                    {
                        Buchung.BU_FREIESFELD10 = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BuchId", out position))
                    {
                        Buchung.SortNumber = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnummer", out position))
                    {
                        Buchung.BELEGNR = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out position))
                    {
                        Buchung.BELEGDATUM = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("FremdBelegnummer", out position))
                    {
                        Buchung.BELEGNR2 = data[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out position))
                    {
                        Buchung.BUCHUNGSDATUMTAG = data[position].Replace("\"", "");
                    }

                    // Buchungsart is read a second time to set KennungEB. Eröffnungsbilanzbuchung,
                    // in any case, becomes ja, and anything else becomes an empty string;
                    // Buchungen uses this mark to choose opening-balance handling.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsart", out position))
                    {
                        Buchung.KennungEB = data[position].Replace("\"", "");
                        if (Buchung.KennungEB.ToLower().Equals("eröffnungsbilanzbuchung"))
                        {
                            Buchung.KennungEB = "ja";
                        }
                        else
                        {
                            Buchung.KennungEB = string.Empty;
                        }
                    }

                    // The first header for each BuchId is kept; later headers with the same id are
                    // ignored.
                    if (!Dict_BuchungKopf.ContainsKey(Buchung.SortNumber))
                    {
                        Dict_BuchungKopf.Add(Buchung.SortNumber, Buchung);

                    }
                }
                catch (Exception fehler)
                {
                    if (Buchung.ErrorResult(fehler, reihe).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            datensatz.Clear();
        }

        #endregion 

        #region Buchungen - 2024

        /// <summary>
        /// Reads booking lines and drops those from another fiscal year, on skipped or rejected
        /// accounts, with zero amounts, without a header or from op-restposten bookings. It merges
        /// header data into the rest and appends them to ListeBuchung, with a contra account taken
        /// from faktoren.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // reihe counts every parsed row, including filtered ones, so the number passed to
            // ErrorResult matches the row's position in the file data.
            List<string[]> datensatz = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int reihe = 0;

            foreach (string[] data in datensatz)
            {
                reihe++;
                Buchung Buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                TelroVo.Toolbox.Common.Parameter.Unterkonto UnterKonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();

                try
                {
                    int position = new int();

                    // A line whose Wirtschaftsjahr parses as an integer must match the calendar
                    // year of Wj_Beginn: if Wj_Beginn falls in year N, a line marked N+1 is
                    // dropped. A missing or non-numeric year keeps the line.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Wirtschaftsjahr", out position))
                    {
                        string Wirtschaftsjahr = data[position].Replace("\"", "");

                        if (int.TryParse(Wirtschaftsjahr, out int output))
                        {
                            if (output != Convert.ToInt32(Convert.ToDateTime(faktoren.Wj_Beginn).Year))
                            {
                                continue;
                            }
                        }
                    }

                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoNr", out position))
                    {
                        Buchung.AltKonto = data[position].Replace("\"", "");

                        if (Double.TryParse(Buchung.AltKonto, out double o_Konto2))
                        {
                            Buchung.AltKonto = o_Konto2.ToString();
                        }

                        bool skipKonto = false;
                        // SkipKonto_Check gets the number without leading zeros when it is
                        // numeric, and the raw text otherwise. A match drops the line before any
                        // conversion.
                        if (Double.TryParse(Buchung.AltKonto, out double o_Konto2_other))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                        }

                        if (skipKonto)
                        {
                            continue;
                        }

                      

                        // Ermitteln_Konto computes the target account. A line it flags Abgelehnt
                        // is listed for the user and not imported.
                        Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, UnterKonto).ToString();

                        if (Buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);

                            continue;
                        }
                    }
                    else
                    {
                        // Without a KontoNr column, every line is skipped here.
                        continue;
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GegenKontoNr", out position))
                    {
                        // The file's contra account is kept raw in BU_FREIESFELD1 and converted in
                        // BU_FREIESFELD2. If the conversion throws, all three fields become 0.
                        // GEGENKONTO itself is set further down from faktoren, not from this
                        // column.
                        Buchung.BU_FREIESFELD1 = "0";
                        try
                        {
                            Buchung.AltGegenkonto = data[position].Replace("\"", "");

                            Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;

                            Buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(Buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }
                        catch (Exception)
                        {
                            Buchung.AltGegenkonto = "0";
                            Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;
                            Buchung.BU_FREIESFELD2 = "0";
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out position))
                    {
                        if (!String.IsNullOrEmpty(data[position].Replace("\"", "")))
                        {
                            Buchung.BETRAG = Convert.ToDouble(data[position].Replace("\"", ""));
                        }
                    }

                    if (Buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHaben", out position))
                    {
                        Buchung.BetragVorzeichen = data[position].Replace("\"", "");
                    }

                    // H, in any case, marks the credit side and negates the amount, so 150 becomes
                    // -150. Any other mark keeps it positive.
                    if (Buchung.BetragVorzeichen.ToLower().Equals("h"))
                    {
                        Buchung.BETRAG *= (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out position))
                    {
                        // Semicolons in the text become hyphens, so the text holds no copy of the
                        // input's field separator.
                        Buchung.BUCHUNGSTEXT = data[position].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle", out position))
                    {
                        // KOST1 and GKOST1 both take the cost centre, and both are replaced by the
                        // Dict_Kost1 mapping when one exists. A final value of 0, whether raw or
                        // mapped, is cleared to empty.
                        Buchung.KOST1 = data[position].Replace("\"", string.Empty);

                        Buchung.GKOST1 = data[position].Replace("\"", string.Empty);

                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchung.KOST1))
                        {
                            Buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchung.KOST1];
                            Buchung.GKOST1 = Buchung.KOST1;
                        }

                        if (Buchung.KOST1.Equals("0"))
                        {
                            Buchung.KOST1 = string.Empty;
                            Buchung.GKOST1 = Buchung.KOST1;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostentraeger", out position))
                    {
                        // Cost units follow the same rule with Dict_Kost2: map if known, then
                        // clear a final 0.
                        Buchung.KOST2 = data[position].Replace("\"", string.Empty);

                        Buchung.GKOST2 = data[position].Replace("\"", string.Empty);

                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(Buchung.KOST2))
                        {
                            Buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[Buchung.KOST2];
                            Buchung.GKOST2 = Buchung.KOST2;
                        }

                        if (Buchung.KOST2.Equals("0"))
                        {
                            Buchung.KOST2 = string.Empty;
                            Buchung.GKOST2 = Buchung.KOST2;
                        }
                    }
                   
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BuchId", out position))
                    {
                        Buchung.SortNumber = data[position].Replace("\"", "");
                    }

                    // Merge BuchungsKopf and BuchungsZeile
                    if (Dict_BuchungKopf.ContainsKey(Buchung.SortNumber))
                    {
                        // The header's booking type replaces the line's, and lines belonging to
                        // op-restposten bookings are dropped.
                        Buchung.BU_FREIESFELD10 = Dict_BuchungKopf[Buchung.SortNumber].BU_FREIESFELD10;

                        if (Buchung.BU_FREIESFELD10.ToLower().Equals("op-restposten"))
                        {
                            continue;
                        }

                        Buchung.BELEGDATUM = Dict_BuchungKopf[Buchung.SortNumber].BELEGDATUM;

                        // BELEGDATUM must convert to DateTime here. An unparsable value throws and
                        // goes to ErrorResult for this row.
                        Buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);

                        Buchung.BUCHUNGSDATUMTAG = Dict_BuchungKopf[Buchung.SortNumber].BUCHUNGSDATUMTAG;

                        Buchung.BuchungsDatumTag_Pruefung(Buchung.BUCHUNGSDATUMTAG, faktoren);

                        // A parsable booking date is rewritten as an unpadded day, a two-digit
                        // month and the year: day 5 of month 3 gives 5.03. followed by the
                        // four-digit year. An unparsable date drops the line.
                        if (DateTime.TryParse(Buchung.BUCHUNGSDATUMTAG, out DateTime date))
                        {
                            string buchungsdatum_vorher_tag = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";

                            string buchungsdatum_vorher_monat = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";

                            // The month string includes its dot, so a length of 2 means a single
                            // digit, as in 3., which becomes 03.
                            if (buchungsdatum_vorher_monat.Length == 2)
                            {
                                buchungsdatum_vorher_monat = "0" + buchungsdatum_vorher_monat;
                            }

                            string buchungsdatum_vorher_jahr = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            Buchung.BUCHUNGSDATUMTAG = buchungsdatum_vorher_tag + buchungsdatum_vorher_monat + buchungsdatum_vorher_jahr;

                            // Fiscal month, calendar month and calendar year are all derived from
                            // the rewritten date; DateTime.Parse reads it with the current
                            // culture.
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        else
                        {
                            continue;
                        }

                        // Document date, both document numbers and the opening-balance mark are
                        // copied from the header after the date checks.
                        Buchung.BELEGDATUM = Dict_BuchungKopf[Buchung.SortNumber].BELEGDATUM;

                        Buchung.BELEGNR = Dict_BuchungKopf[Buchung.SortNumber].BELEGNR;

                        Buchung.BELEGNR2 = Dict_BuchungKopf[Buchung.SortNumber].BELEGNR2;

                        Buchung.KennungEB = Dict_BuchungKopf[Buchung.SortNumber].KennungEB;
                    }
                    else
                    {
                        // A line whose BuchId has no header is not imported.
                        continue;
                    }

                    // Eröffanungsbilanz               
                    if (Buchung.KennungEB.Equals("ja"))
                    {
                        #region Eröffanungsbilanzbuchung für SaldenVortrag
                        // Opening balances get code 7 and keep their amount as BetragSaldovortrag.
                        // Accounts up to Neu_Skr_Bis_Sachkonten use the ledger carry-forward
                        // contra account. Accounts from Neu_Skr_Von_Debitoren up to and
                        // including Neu_Skr_Bis_Debitoren use the debtor one, and all others the
                        // creditor one. With bounds of 9999 and 10000 to 69999, account 1200 takes
                        // the ledger, 10000 the debtor and 70000 the creditor account.
                        if (Convert.ToInt64(Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            Buchung.BUCHUNGSSL = "7";

                            Buchung.BetragSaldovortrag = Buchung.BETRAG;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if ((Convert.ToInt64(Buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren))
                        {
                            Buchung.BUCHUNGSSL = "7";

                            Buchung.BetragSaldovortrag = Buchung.BETRAG;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            Buchung.BUCHUNGSSL = "7";

                            Buchung.BetragSaldovortrag = Buchung.BETRAG;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        #endregion
                    }
                    else
                    {
                        // Ordinary bookings get code 4 and the clearing account from faktoren as
                        // contra account, so every such line is booked against that single
                        // account.
                        Buchung.BUCHUNGSSL = "4";

                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception fehler)
                {
                    // Same ErrorResult handling as the other readers. OK skips the row; any other
                    // answer stops reading and leaves the lines imported so far in ListeBuchung.
                    if (Buchung.ErrorResult(fehler, reihe).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            datensatz.Clear();
        }

        #endregion

        #endregion

    }

    #endregion
}
