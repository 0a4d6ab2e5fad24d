/*
 * Recognises an asset-accounting export made of tab-separated text files and turns it into client
 * master data and asset records for the import. CanConvert looks only at file names.
 * MandantenstammAusWirtschaftsjahr builds a single Mandantenstamm from the year in a listeas_bp
 * file name and the second line of a firm file. DatenEinlesen picks the listeas_bp, spiegeas_bp
 * and abgangas_bp files for the year of faktoren.Wj_Beginn and hands their lines to five private
 * passes. The passes share no fields and read none of each other's output: each one parses every
 * inventory line itself, finds the spiegel row with the same raw column 0 key, and appends to the
 * lists of the ThirdPartyProvidersImport it receives. Errors appear in message boxes, and a
 * failure on one asset lets the user skip that line or stop the current pass.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for this export. Apart from the encoding used for every file
    /// read and three settable flags, all members are computed or constant, and none of the import
    /// methods change a field. An instance therefore carries nothing over from one run to the next
    /// and can be reused for several imports.
    /// </summary>
    class LexwareAnlagenbuchhaltung : IThirdPartyProvider
    {
        #region Private Felder

        /// <summary>
        /// Not used in the code shown.
        /// </summary>
        private Dictionary<string, string> dictKontenbeschriftungen = new System.Collections.Generic.Dictionary<string, string>();

        #endregion // Private Felder
   
        #region Eigenschaften

        #region IThirdPartyProvider Member
        /// <summary>
        /// A fixed label with no setter, so every instance reports the same text.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        /// <summary>
        /// These three flags have setters and start false, unlike the constant getters that follow.
        /// </summary>
        public bool Automatically { get; set; } = false;



        public bool cbx_Aufbereitung_Enabled { get; set; } = false;

        public bool Buchungskreisverwaltung { get; set; } = false;

        /// <summary>
        /// From here on the flags are constants. Only chk_Anlagenbuchhaltung_Enabled,
        /// chk_Anlagenbuchhaltung_Checked, chk_Mandant_Checked and skipKonten_Standard return true.
        /// Every other flag returns false and both prefix values return 0, so the asset-accounting
        /// option is the only one reported as both enabled and checked.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get
            {
                return false;
            }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// DatenEinlesen tests faktoren.Chk_Anlagenbuchhaltung, not this getter, before it runs any
        /// pass.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Buchungen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Buchungen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Debitoren_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Debitoren_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Kreditoren_Checked
        {
            get
            {
                return false;
            }
        }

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

        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Sachkonten_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_SaldenListen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        public bool FreieFelder
        {
            get
            {
                return false;
            }
        }

        public bool skipKonten_Standard
        {
            get
            {
                return true;
            }
        }

        public bool Praefix_Freischalten
        {
            get
            {
                return false;
            }
        }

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

        /// <summary>
        /// ToString is not overridden in this class, so this yields the namespace-qualified type
        /// name. The methods below take its last '.'-separated segment, the class name, as the
        /// provider text.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }
        #endregion // IThirdPartyProvider Member

        /// <summary>
        /// Code page 1252 is used for every File.ReadAllLines in this class, for the firm file as
        /// well as the three asset files. The setter lets a caller choose another encoding before
        /// any read takes place.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        #endregion // Eigenschaften

        #region Methoden

        #region IThirdPartyProvider Member

        /// <summary>
        /// Prüft, ob die konfigurierte 3. Anbieterssoftware ermittelt werden kann.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Detection needs firm, listeas_bp and spiegeas_bp files, and no jour_bp file. A
            // jour_bp file is taken to mean a different export, so this provider declines.
            string firm = "firm";
            // These fragments are compared against lowercased file names, so they must stay
            // lowercase to match at all.
            string anlagenBuchhaltung = "listeas_bp";
            string anlagenSpiegel = "spiegeas_bp";
            string jourBp = "jour_bp";

            // Each flag can only turn true inside the loop and is never reset, so neither the
            // order of the files nor duplicates change the result.
            bool firmPresent = false;
            bool anlagenBuchhaltungPresent = false;
            bool anlagenSpiegelPresent = false;
            bool jourPidPresent = false;

            // Only the file name is tested, lowercased and with Contains. Directory parts of the
            // path do not count, and a fragment may sit anywhere in the name: 'Firm2023.TXT' sets
            // firmPresent. One name can set several flags. An empty input leaves all four false,
            // so the method returns false.
            foreach (string AktDatei in FremdanbieterInfos)
            {
                var fiP = new FileInfo(AktDatei);
                if (fiP.Name.ToLower().Contains(firm))
                {
                    firmPresent = true;
                }

                if (fiP.Name.ToLower().Contains(anlagenBuchhaltung))
                {
                    anlagenBuchhaltungPresent = true;
                }

                if (fiP.Name.ToLower().Contains(anlagenSpiegel))
                {
                    anlagenSpiegelPresent = true;
                }

                if (fiP.Name.ToLower().Contains(jourBp))
                {
                    jourPidPresent = true;
                }
            }

            // Example: firm.txt, listeas_bp2023.txt and spiegeas_bp2023.txt give true. Adding
            // jour_bp2023.txt to the same set gives false.
            return firmPresent && anlagenBuchhaltungPresent && anlagenSpiegelPresent && !jourPidPresent;
        }

        /// <summary>
        /// Embtedded Provider ermitteln.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A new list holding one name is built on every call. SetControls compares against it.
            return new List<string> { "Lexware Anlagenbuchhaltung Pro" };
        }

        /// <summary>
        /// FormGui setzen.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // Result stays false unless ProviderName equals the single embedded name exactly, with
            // the same case and spacing. The method changes no state and only reports whether the
            // names match.
            bool Result = false;

            // welche Anbieter sind eingebettet.
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Result = true;
                    break;
                }
            }
            return Result;
        }

        /// <summary>
        /// Mandantenstamm aus den Quelldaten ermitteln.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse is used only on the manual path: for the check itself and, if that fails,
            // for ErrorResult.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListeMandant = new List<Mandantenstamm>();

            // Jahr stays empty unless a listeas_bp file name supplies it. It feeds mandant.Jahr
            // and the default fiscal-year dates in the firm-file branches.
            string Jahr = string.Empty;
            
            // The same Mandantenstamm object is filled through every step, and each return hands
            // back a list holding exactly this one object.
            Mandantenstamm mandant = new Mandantenstamm();
            // Only the exact text "manuell" runs the manual check, which reports through
            // mandant.Result. Any other value, including null, marks the client as found without
            // checking.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            { 
                mandant.Result = true;
            }

            if (!mandant.Result)
            {
                // On a failed manual check, a client with an empty number is returned only if
                // ErrorResult reports OK. Otherwise the code falls through and adds the unchecked
                // client at the end.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    ListeMandant.Add(mandant);
                    return ListeMandant;
                }
            }
            else
            {
                // Reached when the manual check passed or was skipped. The empty list is replaced
                // by the search below.
                List<String> ListeFibuStammFiles = new List<string>();
                // The lowercased pattern is used for a search that is case-insensitive on Windows.
                // More than one listeas_bp file means several years were delivered, and the run is
                // refused.
                ListeFibuStammFiles = Directory.EnumerateFiles(PathZeitraum, "listeas_bp*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                if (ListeFibuStammFiles.Count > 1)
                {
                    // The file count and the class name are passed on. The client is then returned
                    // with Result false and an empty Mandantennummer, so the caller receives a
                    // single failed record.
                    mandant.Error_AnzahlJahre_Result(ListeFibuStammFiles.Count(), NameDerKlasse.Split('.').Last());
                    ListeFibuStammFiles.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    ListeMandant.Add(mandant);
                    return ListeMandant;
                }

                // ListSum holds the firm file paths and listFibuFile the lines of the file being
                // read. Both are replaced on assignment, never appended to.
                List<string> ListSum = new List<string>();
                List<string> listFibuFile = new List<string>();

                try
                {
                    // The same pattern is searched again. With no listeas_bp file, FirstOrDefault
                    // gives null and new FileInfo(null) throws, and that is how Jahr stays empty
                    // in this case.
                    var fiKon = new FileInfo(Directory.EnumerateFiles(PathZeitraum, "listeas_bp*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList().FirstOrDefault());
                    // The year is taken from the file name. Example: "listeas_bp2023.txt" gives
                    // "2023". Any failure leaves it empty and the error is ignored.
                    Jahr = fiKon.Name.ToLower().Replace("listeas_bp", string.Empty).Replace(".txt", string.Empty);

                }
                catch (Exception)
                {
                }

                try
                {
                    // Every firm*.txt in the folder tree is read, and each file with at least two
                    // lines writes into the same mandant, so with several firm files the last one
                    // enumerated decides the values. A firm file with fewer than two lines sets
                    // nothing, not even PathOriginalFibu or Provider.
                    ListSum = Directory.EnumerateFiles(PathZeitraum, "firm*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    // SKR aus FIBU-Analyse holen
                    for (int i = 0; i < ListSum.Count; i++)
                    {
                        // fiKon is the firm file currently being read. Its folder later becomes
                        // PathOriginalFibu.
                        var fiKon = new FileInfo(ListSum[i]);

                        // The whole file is read with the encoding property, although only its
                        // second line is used.
                        listFibuFile = File.ReadAllLines(fiKon.FullName, encoding).ToList();

                        // ListFibuFile auswerten
                        for (int x = 0; x < listFibuFile.Count; x++)
                        {
                            // Only the second line (index 1) of each firm file holds client data.
                            // Line 0 is the header.
                            if (x == 1)
                            {
                                // Because the line is split on tab alone, quote characters stay in
                                // the fields, and each field removes them on its own. Quotes do
                                // not group text: every tab starts a new column.
                                string[] bezFibuStamm = listFibuFile[x].Split('\t');
                                // A 13-field line carries the tax method in column 10 and the
                                // chart code in column 12. On any exception, the catch
                                // reinterprets the line with the other column layout, where the
                                // fiscal year in column 11 has the form "dd.mm.yy - dd.mm.yy".
                                if (bezFibuStamm.Length == 13)
                                {
                                    try
                                    {

                                        // Column 0 supplies both Kurzbezeichnung and Name1.
                                        // Columns 1 to 5 give Strasse, Plz, Ort, Telefon1 and Fax.
                                        // Email, Url and Hauswaehrung are not set in this branch.
                                        mandant.Jahr = Jahr; // Jahr ist das Startjahr der einzulesen Temp-Mandanten-Daten
                                        mandant.Kurzbezeichnung = bezFibuStamm[0].Replace("\"", "");
                                        mandant.Name1 = bezFibuStamm[0].Replace("\"", "");
                                        mandant.Strasse = bezFibuStamm[1].Replace("\"", "");
                                        mandant.Plz = bezFibuStamm[2].Replace("\"", "");
                                        mandant.Ort = bezFibuStamm[3].Replace("\"", "");
                                        mandant.Telefon1 = bezFibuStamm[4].Replace("\"", "");
                                        mandant.Fax = bezFibuStamm[5].Replace("\"", "");

                                        // Because the test uses Contains, the column may hold more
                                        // text than the phrase. A value that starts with
                                        // "Betriebsvermögensvergleich" and goes on still becomes
                                        // "soll". Text that matches neither phrase is kept as it
                                        // stands.
                                        mandant.VersteuerungsArt = bezFibuStamm[10].Replace("\"", "");
                                        if (mandant.VersteuerungsArt.Contains("Einnahmen-Überschussrechnung"))
                                        {
                                            mandant.VersteuerungsArt = "ist";
                                        }
                                        else if (mandant.VersteuerungsArt.Contains("Betriebsvermögensvergleich"))
                                        {
                                            mandant.VersteuerungsArt = "soll";
                                        }

                                        try
                                        {
                                            // The SKR number is the two characters at positions 4
                                            // and 5 of column 12. If the field is too short or not
                                            // numeric, SKR and SkrArt stay unset.
                                            mandant.SKR = Convert.ToInt32(bezFibuStamm[12].Replace("\"", "").Substring(4, 2)).ToString();
                                            mandant.SkrArt = "angeliefert";
                                        }
                                        catch (Exception)
                                        {
                                        }
                                        // The fiscal year is assumed to be the calendar year taken
                                        // from the file name. Example: 2023 gives 01.01.2023 to
                                        // 31.12.2023.
                                        mandant.WjBeginnTag = "01";
                                        mandant.WjBeginnMonat = "01";
                                        mandant.WjBeginnJahr = Jahr;

                                        mandant.WjBeginnJahr = Jahr;
                                        // If Jahr stayed empty, WjBeginn becomes "01.01." and
                                        // WjEnde "31.12.", with no year.
                                        mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;


                                        mandant.WjEndeTag = "31".TrimStart();
                                        mandant.WjEndeMonat = "12";
                                        mandant.WjEndeJahr = Jahr;

                                        mandant.WjEndeJahr = Jahr;
                                        mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                    }
                                    catch (Exception)
                                    {
                                        // Runs only when the block above throws. Besides the
                                        // fields above, it reads columns 6 to 9 and 11. An
                                        // exception in here is not caught locally; it goes to the
                                        // outer catch, which shows it and replaces mandant with a
                                        // new one.
                                        mandant.Jahr = Jahr; // Jahr ist das Startjahr der einzulesen Temp-Mandanten-Daten
                                        mandant.Kurzbezeichnung = bezFibuStamm[0].Replace("\"", "");
                                        mandant.Name1 = bezFibuStamm[0].Replace("\"", "");
                                        mandant.Strasse = bezFibuStamm[1].Replace("\"", "");
                                        mandant.Plz = bezFibuStamm[2].Replace("\"", "");
                                        mandant.Ort = bezFibuStamm[3].Replace("\"", "");
                                        mandant.Telefon1 = bezFibuStamm[4].Replace("\"", "");
                                        mandant.Fax = bezFibuStamm[5].Replace("\"", "");
                                        mandant.Email = bezFibuStamm[6].Replace("\"", "");
                                        mandant.Url = bezFibuStamm[7].Replace("\"", "");
                                        // A currency column holding "€" is stored as "EUR". Any
                                        // other text is kept as it is.
                                        mandant.Hauswaehrung = bezFibuStamm[8].Replace("\"", "").Replace("€", "EUR");

                                        // Unlike the 13-field branch, column 9 must equal a phrase
                                        // exactly once quotes are removed. Any extra text leaves
                                        // the raw value in place.
                                        mandant.VersteuerungsArt = bezFibuStamm[9].Replace("\"", "");
                                        if (mandant.VersteuerungsArt == "Einnahmen-Überschussrechnung")
                                        {
                                            mandant.VersteuerungsArt = "ist";
                                        }
                                        else if (mandant.VersteuerungsArt == "Betriebsvermögensvergleich")
                                        {
                                            mandant.VersteuerungsArt = "soll";
                                        }

                                        // Example: "01.07.22 - 30.06.23" splits on '-' into
                                        // "01.07.22 " and " 30.06.23". Each part is then split on
                                        // '.', and spaces are removed, which gives day 01, month
                                        // 07 and year 22 for the start. A date text without '-'
                                        // leaves bezWJ with one element, and bezWJ[1] below then
                                        // throws.
                                        string[] bezWJ = bezFibuStamm[11].Replace("\"", "").Split('-');

                                        string[] bezWJBeginn = bezWJ[0].Split('.');

                                        mandant.WjBeginnTag = bezWJBeginn[0].Replace(" ", "").TrimStart();
                                        mandant.WjBeginnMonat = bezWJBeginn[1].Replace(" ", "").TrimStart();
                                        mandant.WjBeginnJahr = bezWJBeginn[2].Replace(" ", "").TrimStart();
                                        // Two-digit years get a "20" prefix, so "23" becomes
                                        // "2023". Dates before 2000 would be misread.
                                        mandant.WjBeginnJahr = "20" + mandant.WjBeginnJahr;
                                        mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;

                                        string[] bezWJEnde = bezWJ[1].Split('.');
                                        mandant.WjEndeTag = bezWJEnde[0].Replace(" ", "").TrimStart();
                                        mandant.WjEndeMonat = bezWJEnde[1].Replace(" ", "").TrimStart();
                                        mandant.WjEndeJahr = bezWJEnde[2].Replace(" ", "").TrimStart();
                                        mandant.WjEndeJahr = "20" + mandant.WjEndeJahr;
                                        // mandant.Jahr is overwritten here with the four-digit
                                        // start year from column 11, so in this branch the year
                                        // from the file name is not kept.
                                        mandant.Jahr = mandant.WjBeginnJahr;

                                        // With the example above, WjBeginn is "01.07.2022" and
                                        // WjEnde "30.06.2023".
                                        mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                    }
                                }
                                else
                                {
                                    // Every line with a field count other than 13 takes this
                                    // layout: the chart text is in column 9 and the fiscal year is
                                    // the calendar year from the file name. Columns 0 to 8 are
                                    // read outside any local try, so a line with fewer than nine
                                    // fields throws into the outer catch. With exactly nine
                                    // fields, only the SKR parse fails.
                                    mandant.Jahr = Jahr; // Jahr ist das Startjahr der einzulesen Temp-Mandanten-Daten
                                    mandant.Kurzbezeichnung = bezFibuStamm[0].Replace("\"", "");
                                    mandant.Name1 = bezFibuStamm[0].Replace("\"", "");
                                    mandant.Strasse = bezFibuStamm[1].Replace("\"", "");
                                    mandant.Plz = bezFibuStamm[2].Replace("\"", "");
                                    mandant.Ort = bezFibuStamm[3].Replace("\"", "");
                                    mandant.Telefon1 = bezFibuStamm[4].Replace("\"", "");
                                    mandant.Fax = bezFibuStamm[5].Replace("\"", "");
                                    mandant.Email = bezFibuStamm[6].Replace("\"", "");
                                    mandant.Url = bezFibuStamm[7].Replace("\"", "");
                                    mandant.Hauswaehrung = bezFibuStamm[8].Replace("\"", "").Replace("€", "EUR");
                                    try
                                    {
                                        // A chart field such as "TORDEREL SKR 03" is reduced to its
                                        // digits, giving 3. If parsing fails, SKR stays unset, but
                                        // SkrArt is still set right after.
                                        mandant.SKR = Convert.ToInt32(bezFibuStamm[9].Replace("\"", string.Empty).Replace("TORDEREL", string.Empty).Replace("SKR", string.Empty)).ToString();
                                        mandant.SkrArt = "angeliefert";
                                    }
                                    catch (Exception)
                                    {
                                    }
                                    mandant.SkrArt = "angeliefert";
                                    mandant.WjBeginnTag = "01";
                                    mandant.WjBeginnMonat = "01";
                                    mandant.WjBeginnJahr = Jahr;

                                    mandant.WjBeginnJahr = Jahr;
                                    mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;


                                    mandant.WjEndeTag = "31".TrimStart();
                                    mandant.WjEndeMonat = "12";
                                    mandant.WjEndeJahr = Jahr;

                                    mandant.WjEndeJahr = Jahr;
                                    mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                }
                                // Set only when a firm file has a second line. Because the search
                                // is recursive, this can be a subfolder of PathZeitraum.
                                mandant.PathOriginalFibu = fiKon.DirectoryName;

                                // The provider is the last '.' segment of NameDerKlasse, that is,
                                // the class name.
                                mandant.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure reading the firm data discards everything gathered so far and
                    // returns an empty client record.
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    mandant = new Mandantenstamm();
                }

            }

            // A previously saved client file in the folder is applied last, on top of the values
            // read from the firm file.
            List<String> ListeMandFiles = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            // This also runs after a failed manual check whose ErrorResult was not OK, and after
            // the catch above replaced mandant, so MandantenstammGespeichert receives those
            // records as well. The file name is matched exactly, and every match in the folder
            // tree is passed on together with the same mandant.
            if (ListeMandFiles.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, ListeMandFiles);
            }

            ListeMandant.Add(mandant);
            return ListeMandant;
        }

        /// <summary>
        /// Import der Anlagen-Daten
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,
            TelroVo.Toolbox.Common.Parameter.Faktoren faktoren,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            // Reused for each file found by the loop below.
            FileInfo dirInfo;

            // These lists stay empty when no file of that kind matches or its read fails. Every
            // pass handles an empty list, because its loops then do not run.
            List<String> listeOriginalAnlagenInventarStamm = new List<String>();
            List<String> listeOriginalAnlagenSpiegel = new List<String>();
            List<String> listeOriginalAnlagenAbgang = new List<String>();

            // After the loop, only the inventory path is tested. The spiegel and disposal paths
            // are used just for their reads and messages.
            string FileOriginalAnlagenInventarStamm = string.Empty;
            string FileOriginalAnlagenSpiegel = string.Empty;
            string FileOriginalAnlagenAbgang = string.Empty;


            // OriginalFiles einlsen
            foreach (var AktDatei in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                // The "*.txt" pattern is a lowercase literal, and the search includes subfolders,
                // so year files anywhere under Path_Import are considered.
                dirInfo = new FileInfo(AktDatei);
                string AnlagenBuchhaltungFile = dirInfo.Name.ToLower();

                // Files are chosen by name plus the fiscal-year start year, for example
                // "listeas_bp2023". Files for other years are ignored. If several files match, the
                // last one enumerated wins.
                if (AnlagenBuchhaltungFile.Contains("listeas_bp" + System.DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    FileOriginalAnlagenInventarStamm = dirInfo.FullName;
                    try
                    {
                        // If this read throws, only a message is shown. The path stays set and the
                        // list keeps what it held before, so the passes still run over that list.
                        listeOriginalAnlagenInventarStamm = File.ReadAllLines(FileOriginalAnlagenInventarStamm, encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Inventarstamm", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                    // A name that matches the inventory pattern is not tested against the other
                    // two.
                    continue;
                }
                if (AnlagenBuchhaltungFile.Contains("spiegeas_bp" + System.DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    FileOriginalAnlagenSpiegel = dirInfo.FullName;
                    try
                    {
                        listeOriginalAnlagenSpiegel = File.ReadAllLines(FileOriginalAnlagenSpiegel, encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Anlagenspiegel", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                    continue;
                }
                // The disposal file is optional. Without it the list stays empty and disposal
                // movements get no date or proceeds.
                if (AnlagenBuchhaltungFile.Contains("abgangas_bp" + System.DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    FileOriginalAnlagenAbgang = dirInfo.FullName;
                    try
                    {
                        listeOriginalAnlagenAbgang = File.ReadAllLines(FileOriginalAnlagenAbgang, encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Anlagenabgang", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
            

            }

            // The passes run in this order: master data, depreciation, additions, disposals,
            // totals. Each pass re-reads every inventory line on its own, and any one of them can
            // be cancelled separately.
            if (!string.IsNullOrEmpty(FileOriginalAnlagenInventarStamm) && faktoren.Chk_Anlagenbuchhaltung == true)
            {
                // Each pass gets the same unchanged lists and adds to thirdPartyProvidersImport in
                // turn. The movements of one asset therefore end up spread over the list in pass
                // order rather than grouped together.
                AnlagenbuchhaltungStamm(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAfa(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungZugang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAbgang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, listeOriginalAnlagenAbgang, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungSumme(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenSpiegel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion // IThirdPartyProvider Member
        }

        /// <summary>
        /// Builds, for each inventory line, one Wirtschaftsgut, one Inventarentwicklung and a 100
        /// carry-forward movement dated at Wj_Beginn, and adds them to the import lists. It is the
        /// only pass that fills ListeInventarstamm and ListeInventarEntwicklung. The later passes
        /// add only movements that carry the same WgId.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The loop below starts at index 1 and stops before Count - 1, so the header and the
            // last line of the inventory file are never processed. Example: 10 lines give i from 1
            // to 8, and a file of two lines or fewer gives no assets at all.
            StringReader sr;
            // Schleife EQU
            for (int i = 1; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                string[] bez;

                // These are created before the try so the catch can name the asset in its message.
                // If the failure comes before Inventarnummer is set, the message shows no number.
                Wirtschaftsgut WG_Partner = new Wirtschaftsgut();
                Inventarentwicklung INVEW = new Inventarentwicklung();
                InventarBewegung BEW = new InventarBewegung();


                // First try quote-aware parsing. If a field has unbalanced quotes, ReadFields
                // throws and the same line is parsed again without quote handling. That second
                // attempt has no catch of its own, so an error there ends the whole pass.
                try
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    // With quote handling off, quote characters stay inside the fields. That is
                    // why every column read below removes them with Replace.
                    parser.HasFieldsEnclosedInQuotes = false;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }


                try
                {

                    //SB-EB - compare
                    string[] bezWG = null;
                    long WGNr = 0;

                    WG_Partner.Buchungskreis = 0;
                    // The asset key in column 0 may be "account-suffix" or "account/suffix". The
                    // part before the separator is the account number, and the suffix is appended
                    // to it to form the WgId.
                    if (bez[0].Contains("-"))
                    {
                        // Example: "0420-3" in quotes becomes 0420-3 and splits into "0420" and
                        // "3". A key containing both separators is split only on '-'.
                        bezWG = bez[0].Replace("\"", "").Split('-');
                    }
                    else if (bez[0].Contains("/"))
                    {
                        bezWG = bez[0].Replace("\"", "").Split('/');
                    }


                    if (bezWG != null)
                    {
                        // bezWG.ToString() returns the array type name and is never empty, so this
                        // branch always parses bezWG[0].
                        if (!string.IsNullOrEmpty(bezWG.ToString()))
                        {
                            WGNr = Convert.ToInt64(bezWG[0].Replace("\"", ""));
                        }
                        else
                        {
                            // The same check as in the inner else, made on the raw column 0. It
                            // throws if quotes remain.
                            WGNr = Convert.ToInt64(bez[0]);
                        }
                    }
                    else
                    {
                        // A key with neither separator must be a whole integer. For example,
                        // "1000" gives WGNr 1000, and WgId is then "1000" as well.
                        WGNr = Convert.ToInt64(bez[0]);
                    }

                    // The account number is mapped through the old chart of accounts. The result
                    // is then cut at any '.' so that only the integer part is kept.
                    WG_Partner.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(WGNr), faktoren.KrWechselAktiv));

                    var Kontovergleich = WG_Partner.FibuKonto.ToString().Split('.');
                    if (Kontovergleich.Length > 1)
                    {
                        WG_Partner.FibuKonto = Convert.ToInt64(Kontovergleich[0]);
                    }

                    // Called only after FibuKonto holds the mapped number, and faktoren is passed
                    // along with it.
                    WG_Partner.NEU_KontoNummernErweiternKonto(Convert.ToInt64(WG_Partner.FibuKonto), faktoren);

                    //Quell-Raum-Nr
                    if (bezWG != null && bezWG.Length == 2)
                    {
                        // WgId is the account number followed directly by the suffix, with no
                        // separator. Example: "0420-3" gives "04203" once the leading zeros of the
                        // long are lost, so "420" + "3" = "4203".
                        WG_Partner.WgId = WGNr + bezWG[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        // Keys with more than two parts, such as "420-3-1", also take this branch
                        // and get WgId "420", the account number alone.
                        WG_Partner.WgId = WGNr + "";
                    }

                    // The same text serves as Inventarnummer here and in INVEW, and it names the
                    // asset in the error message.
                    WG_Partner.Inventarnummer = WG_Partner.WgId;
                    // Semicolons become spaces, so "PC; Monitor" becomes "PC  Monitor" with two
                    // spaces.
                    WG_Partner.InventarBezeichnung = bez[1].Replace("\"", "").Replace(";", " ");

                    // The code comparisons below are exact and case-sensitive, so "LIN" is not
                    // treated like "lin". Afa_ArtText is set only for the listed codes.
                    WG_Partner.Afa_Art = bez[3].Replace("\"", "");

                    // A missing depreciation code maps to 80 / "keine Afa". Codes not listed below
                    // are kept unchanged as the raw text.
                    if (string.IsNullOrEmpty(WG_Partner.Afa_Art))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("deg"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("d/l"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("geb"))
                    {
                        WG_Partner.Afa_Art = "12";
                        WG_Partner.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }

                    else if (WG_Partner.Afa_Art.Equals("gwg"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("hsv"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("k"))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "Keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("kts"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("lin"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sas"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sb"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("spo"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    // AKHKDatum stays the raw text from column 2 with no date parsing, and
                    // Afa_BeginnDatum receives the same text.
                    WG_Partner.AKHKDatum = bez[2].Replace("\"", "");
                    WG_Partner.Afa_BeginnDatum = WG_Partner.AKHKDatum;
                    // Useful life in column 4 is given in years and is stored in months. Example:
                    // 5 gives 60.
                    WG_Partner.NutzungsdauerMonate = Convert.ToInt32(bez[4].Replace("\"", "")) * 12;
                    WG_Partner.AKHKEndeWj = Convert.ToDouble(bez[6].Replace("\"", ""));
                    
                    // NAfaVj comes from column 7 and NAfa from column 8 of the inventory line.
                    // NAfaVj can still be cleared after the spiegel lookup.
                    WG_Partner.NAfaVj = Convert.ToDouble(bez[7].Replace("\"", ""));
                    double NAfa = Convert.ToDouble(bez[8].Replace("\"", ""));
                    // The key keeps its separator, for example "0420-3", so spiegel rows are
                    // matched on the original key and not on the WgId "4203" built above.
                    string VergleichEinzelWgSpiegel = bez[0].Replace("\"", "");

                    // The last spiegel line is never compared, since the loop stops at Count - 1;
                    // an asset whose spiegel row is last keeps AKHKBeginnWj and the other spiegel
                    // values at zero.
                    for (int j = 0; j < listeOriginalAnlagenSpiegel.Count - 1; j++)
                    {
                        try
                        {
                            // Each spiegel line is split again for every field read. Matching is
                            // exact on the unquoted column 0 key, and the first match wins.
                            if (VergleichEinzelWgSpiegel == listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                // Spiegel columns read in this pass: 5 AKHKBeginnWj, 6
                                // Akhk_Zugang, 8 Akhk_Abgang, 9 the transfers, 10
                                // Akhk_Zuschreibung, 12 StWertWjBeg, 13 NAfaWjEnd and 14
                                // StWertWjEnd. The other passes use the same positions. If a
                                // conversion throws partway, the fields read so far keep their
                                // values and break is skipped, so a later row with the same key
                                // can still fill them.
                                WG_Partner.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(5).Replace("\"", ""));
                                INVEW.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(6).Replace("\"", ""));
                                INVEW.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(8).Replace("\"", ""));
                                INVEW.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(10).Replace("\"", ""));
                                INVEW.Akhk_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(9).Replace("\"", ""));
                                // A negative transfer in spiegel column 9 is split into a positive
                                // UmbuchungMinus, and UmbuchungPlus is reset to 0. Example: -250
                                // gives Minus 250, Plus 0.
                                if (INVEW.Akhk_UmbuchungPlus < 0)
                                {
                                    INVEW.Akhk_UmbuchungMinus = INVEW.Akhk_UmbuchungPlus * -1;
                                    INVEW.Akhk_UmbuchungPlus = 0;
                                }
                                // The book-value transfer comes from the same column 9. When it is
                                // negative it is kept as a positive UmbuchungMinus and Plus is 0.
                                INVEW.Buchwert_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(9).Replace("\"", ""));
                                if (INVEW.Buchwert_UmbuchungPlus < 0)
                                {
                                    INVEW.Buchwert_UmbuchungMinus = INVEW.Buchwert_UmbuchungPlus * -1;
                                    INVEW.Buchwert_UmbuchungPlus = 0;
                                }


                                WG_Partner.StWertWjBeg = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(12).Replace("\"", ""));
                                WG_Partner.StWertWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(14).Replace("\"", ""));
                                WG_Partner.NAfaWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            // The error text splits on ';' although the file is tab-separated, so
                            // it appends the whole line rather than the key. The loop then goes on
                            // to the next spiegel line.
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[j].Split(';').ElementAt(0).Replace("\"", ""));

                        }
                    }
                    // An asset with no acquisition cost at year start is new this year, so it has
                    // no prior-year depreciation. Zero is also left when no spiegel line matched.
                    if (WG_Partner.AKHKBeginnWj == 0)
                    {
                        WG_Partner.NAfaVj = 0;
                    }

                    // These five values are the same for every asset and do not depend on the
                    // input.
                    WG_Partner.Restwert = 1;
                    WG_Partner.UebDegLin = "1";
                    WG_Partner.WirkGlAfaBetrag = "1";
                    WG_Partner.Rundung = "1";
                    WG_Partner.UstObjekt = "1";

                    //INVEW
                    INVEW.Buchungskreis = 0;
                    // INVEW copies identity and dates from WG_Partner. Its book-value Zugang,
                    // Abgang and Zuschreibung mirror the Akhk amounts from the spiegel, and
                    // Akhk_EndeWj is column 6 of the inventory line.
                    INVEW.Inventarnummer = WG_Partner.Inventarnummer;
                    INVEW.Bezeichnung = WG_Partner.InventarBezeichnung;
                    INVEW.FibuKonto = WG_Partner.FibuKonto;
                    INVEW.GesNd = WG_Partner.NutzungsdauerMonate;
                    INVEW.Akhk_Datum = WG_Partner.AKHKDatum;
                    INVEW.Akhk_BeginnWj = WG_Partner.AKHKBeginnWj;
                    INVEW.Akhk_EndeWj = WG_Partner.AKHKEndeWj;
                    INVEW.Buchwert_Zugang = INVEW.Akhk_Zugang;
                    INVEW.Buchwert_Abgang = INVEW.Akhk_Abgang;
                    INVEW.Buchwert_Zuschreibung = INVEW.Akhk_Zuschreibung;
                    // Afa_Zugang and Buchwert_Afa both receive NAfa from column 8.
                    INVEW.Afa_Zugang = NAfa;
                    INVEW.Buchwert_Afa = NAfa;
                    INVEW.Buchwert_EndeWj = WG_Partner.StWertWjEnd;
                    INVEW.Buchwert_BeginnWj = WG_Partner.StWertWjBeg;
                    INVEW.Afa_BeginnDatum = WG_Partner.Afa_BeginnDatum;
                    // Afa_BeginnWj takes NAfaVj after the reset above, so it is 0 for an asset
                    // with no AKHKBeginnWj.
                    INVEW.Afa_BeginnWj = WG_Partner.NAfaVj;
                    INVEW.Afa_EndeWj = WG_Partner.NAfaWjEnd;

                    if (INVEW.Akhk_Zugang > 0)
                    {
                        INVEW.Afa_Zugang = NAfa;
                    }

                    INVEW.Afa_Art = WG_Partner.Afa_Art;
                    INVEW.UstObjekt = "1";

                    //Abgänge
                    if (INVEW.Akhk_Abgang != 0)
                    {
                        // For a disposed asset, the book value leaving is the year-start tax value
                        // minus this year's depreciation. Depreciation leaving is the prior-year
                        // total plus this year's, rounded to 2 places. Example: 6000 - 1000 =
                        // 5000, and 4000 + 1000 = 5000.
                        INVEW.Buchwert_Abgang = INVEW.Buchwert_BeginnWj - NAfa;
                        INVEW.Afa_Abgang = Math.Round(INVEW.Afa_BeginnWj + INVEW.Afa_Zugang, 2);
                    }

                    // Both objects are added only if nothing above threw. An asset whose line
                    // fails appears in none of this pass's lists, although each later pass tries
                    // the same line again.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(WG_Partner);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(INVEW);

                    //BEW
                    BEW.Buchungskreis = 0;
                    // WgId links this movement to the Wirtschaftsgut added just above.
                    BEW.WgId = WG_Partner.WgId;
                    BEW.BewegKey = "1";
                    // Wj_Beginn is copied as text, so the carry-forward gets whatever date format
                    // faktoren holds.
                    BEW.BewegDatum = faktoren.Wj_Beginn;
                    BEW.BewegArtNr = "100";
                    // The text includes the quote characters themselves, as do the other movement
                    // texts in this class.
                    BEW.BewegArtText = "\"Vortrag\"";
                    BEW.IntNrBeweg = "1";
                    BEW.KzIntExt = "i";

                    // double.ToString uses the current culture, so 1500.5 gives "1500,5" under a
                    // German culture. The check below converts AhkBetrag back with the same
                    // culture.
                    BEW.StWert = WG_Partner.StWertWjBeg.ToString();
                    BEW.AhkBetrag = WG_Partner.AKHKBeginnWj.ToString();
                    // NAfa is the prior-year depreciation, already reset to 0 for assets without
                    // AKHKBeginnWj.
                    BEW.NAfa = WG_Partner.NAfaVj;

                    // A carry-forward (100) is written only when the acquisition cost at year
                    // start is not zero, so additions made this year get no "Vortrag" line.
                    if (System.Convert.ToDouble(BEW.AhkBetrag) != 0)
                    {
                        // A zero AhkBetrag has two causes: no spiegel row matched, or the matched
                        // row held 0 in column 5.
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(BEW);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips this asset and continues with the next line. Cancel ends this pass
                    // only; DatenEinlesen still runs the following passes.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + WG_Partner.Inventarnummer + Environment.NewLine
                                 + "Bezeichnung: " + WG_Partner.InventarBezeichnung + Environment.NewLine
                                 + "in Zeile: " + i + Environment.NewLine
                                 + Environment.NewLine
                                 + "OK = Nächster Datensatz" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        // continue moves on to the next line, and the objects built for the failed
                        // line are dropped.
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;
                        default:
                            // Any other result leaves the switch, and the loop then goes on just
                            // as with OK.
                            break;
                    }
                }
            }

        }

        /// <summary>
        /// Adds one 7000 movement per inventory line, dated at Wj_Ende and carrying NAfa from
        /// column 8. There is no amount condition, so new additions and disposed assets get this
        /// movement too, provided their line parses and their account can be mapped.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Loop bounds, the two-step parse and the catch handling match the master-data pass.
            // Only the title of the error box differs.
            StringReader sr;
            // Schleife EQU
            for (int i = 1; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                string[] bez;

                Wirtschaftsgut WG_Partner = new Wirtschaftsgut();
                Inventarentwicklung INVEW = new Inventarentwicklung();
                InventarBewegung BEW = new InventarBewegung();


                try
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }


                try
                {

                    //SB-EB - compare
                    WG_Partner.Buchungskreis = 0;
                    // As in the master-data pass, the key is split on '-', or on '/' when it has no
                    // '-'.
                    string[] bezWG = bez[0].Replace("\"", "").Split(bez[0].Contains("-") ? '-' : '/');
                    // Unlike the master-data pass, a key with no separator also goes through
                    // Split. Split('/') then returns the whole key, so "1000" gives one element
                    // and WGNr 1000.
                    long WGNr = Convert.ToInt64(bezWG[0].Replace("\"", ""));

                    // A mapping result that cannot be converted to a long throws into the
                    // per-asset catch, and the asset then gets no depreciation movement.
                    WG_Partner.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(WGNr), faktoren.KrWechselAktiv));

                    var Kontovergleich = WG_Partner.FibuKonto.ToString().Split('.');
                    if (Kontovergleich.Length > 1)
                    {
                        WG_Partner.FibuKonto = Convert.ToInt64(Kontovergleich[0]);
                    }

                    WG_Partner.NEU_KontoNummernErweiternKonto(Convert.ToInt64(WG_Partner.FibuKonto), faktoren);

                    //Quell-Raum-Nr
                    if (bezWG.Length == 2)
                    {
                        // Example: "0420-3" gives WGNr 420 and WgId "4203", the same WgId the
                        // master-data pass builds from that line.
                        WG_Partner.WgId = WGNr + bezWG[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        WG_Partner.WgId = WGNr + "";
                    }

                    WG_Partner.Inventarnummer = WG_Partner.WgId;
                    WG_Partner.InventarBezeichnung = bez[1].Replace("\"", "").Replace(";", " ");

                    WG_Partner.Afa_Art = bez[3].Replace("\"", "");

                    if (string.IsNullOrEmpty(WG_Partner.Afa_Art))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("deg"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("d/l"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("geb"))
                    {
                        WG_Partner.Afa_Art = "12";
                        WG_Partner.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }

                    else if (WG_Partner.Afa_Art.Equals("gwg"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("hsv"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("k"))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "Keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("kts"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("lin"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sas"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sb"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("spo"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    WG_Partner.AKHKDatum = bez[2].Replace("\"", "");
                    WG_Partner.Afa_BeginnDatum = WG_Partner.AKHKDatum;
                    WG_Partner.NutzungsdauerMonate = Convert.ToInt32(bez[4].Replace("\"", "")) * 12;
                    WG_Partner.AKHKEndeWj = Convert.ToDouble(bez[6].Replace("\"", ""));
                    
                    double NAfa = Convert.ToDouble(bez[8].Replace("\"", ""));
                    string VergleichEinzelWgSpiegel = bez[0].Replace("\"", "");

                    for (int j = 0; j < listeOriginalAnlagenSpiegel.Count - 1; j++)
                    {
                        try
                        {
                            if (VergleichEinzelWgSpiegel == listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                // If no spiegel row matches, AKHKBeginnWj stays 0 and Bmgl below
                                // becomes "0".
                                WG_Partner.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(5).Replace("\"", ""));
                                INVEW.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(6).Replace("\"", ""));
                                INVEW.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(8).Replace("\"", ""));
                                INVEW.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(10).Replace("\"", ""));
                                WG_Partner.StWertWjBeg = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(12).Replace("\"", ""));

                                WG_Partner.StWertWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(14).Replace("\"", ""));
                                WG_Partner.NAfaWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[j].Split(';').ElementAt(0).Replace("\"", ""));

                        }
                    }
                    //Afa des Vorjahres
                    WG_Partner.NAfaVj = Convert.ToDouble(bez[7].Replace("\"", ""));
                    // Unlike the master-data pass, column 7 is kept here even when AKHKBeginnWj is
                    // 0.
                    INVEW.Afa_BeginnWj = Convert.ToDouble(bez[7].Replace("\"", ""));
                    INVEW.Afa_Zugang = NAfa;

                    //BEW
                    BEW.NAfa = WG_Partner.NAfaWjEnd;
                    // Bmgl is AKHKBeginnWj as text, so 10000 gives "10000". BmglRestNd is the full
                    // useful life in months from column 4: 5 years gives "60", not a period
                    // reduced by the time already elapsed.
                    BEW.Bmgl = WG_Partner.AKHKBeginnWj.ToString();
                    BEW.BmglRestNd = WG_Partner.NutzungsdauerMonate.ToString();
                    BEW.Buchungskreis = 0;
                    BEW.WgId = WG_Partner.WgId;
                    BEW.BewegKey = "1";
                    // Depreciation movements are dated at the fiscal year end. Carry-forwards are
                    // dated at the year start, additions at the acquisition date, and disposals at
                    // the date from the disposal file.
                    BEW.BewegDatum = faktoren.Wj_Ende;
                    // The number 7000 and its quoted text are written the same way for every
                    // asset.
                    BEW.BewegArtNr = "7000";
                    BEW.BewegArtText = "\"Normal-Afa\"";
                    BEW.IntNrBeweg = "1";
                    BEW.KzIntExt = "i";
                    // StWert and AhkBetrag are empty strings in this movement, not "0".
                    BEW.StWert = string.Empty;
                    BEW.AhkBetrag = string.Empty;

                    // The final value: this year's depreciation from column 8 of the inventory
                    // line.
                    BEW.NAfa = NAfa;

                    // Added for every line that reaches this point. A failed spiegel row only
                    // shows its own message and does not stop this movement.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(BEW);
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + WG_Partner.Inventarnummer + Environment.NewLine
                                 + "Bezeichnung: " + WG_Partner.InventarBezeichnung + Environment.NewLine
                                 + "in Zeile: " + i + Environment.NewLine
                                 + Environment.NewLine
                                 + "OK = Nächster Datensatz" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            // Cancel returns to DatenEinlesen, which then starts the addition
                            // pass.
                            return;
                        default:
                            break;
                    }
                }
            }


        }

        /// <summary>
        /// Adds a 1300 movement carrying the Akhk_Zugang amount for each asset whose spiegel row
        /// has a nonzero Akhk_Zugang, and counts it in faktoren.Anzahl_Inventar_Zugang. Assets with
        /// no matching spiegel row get nothing from this pass.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Loop bounds, parsing and key handling follow the depreciation pass. What differs is
            // the set of spiegel columns read and the filter below.
            StringReader sr;
            // Schleife EQU
            for (int i = 1; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                string[] bez;

                Wirtschaftsgut WG_Partner = new Wirtschaftsgut();
                Inventarentwicklung INVEW = new Inventarentwicklung();
                InventarBewegung BEW = new InventarBewegung();


                try
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }


                try
                {

                    //SB-EB - compare
                    WG_Partner.Buchungskreis = 0;
                    string[] bezWG = bez[0].Replace("\"", "").Split(bez[0].Contains("-") ? '-' : '/');
                    long WGNr = Convert.ToInt64(bezWG[0].Replace("\"", ""));

                    // A mapping failure throws into the catch, so the asset gets no addition
                    // movement and the counter is not raised.
                    WG_Partner.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(WGNr), faktoren.KrWechselAktiv));

                    var Kontovergleich = WG_Partner.FibuKonto.ToString().Split('.');
                    if (Kontovergleich.Length > 1)
                    {
                        WG_Partner.FibuKonto = Convert.ToInt64(Kontovergleich[0]);
                    }

                    WG_Partner.NEU_KontoNummernErweiternKonto(Convert.ToInt64(WG_Partner.FibuKonto), faktoren);

                    //Quell-Raum-Nr
                    if (bezWG.Length == 2)
                    {
                        WG_Partner.WgId = WGNr + bezWG[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        WG_Partner.WgId = WGNr + "";
                    }

                    WG_Partner.Inventarnummer = WG_Partner.WgId;
                    WG_Partner.InventarBezeichnung = bez[1].Replace("\"", "").Replace(";", " ");

                    WG_Partner.Afa_Art = bez[3].Replace("\"", "");

                    if (string.IsNullOrEmpty(WG_Partner.Afa_Art))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("deg"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("d/l"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("geb"))
                    {
                        WG_Partner.Afa_Art = "12";
                        WG_Partner.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }

                    else if (WG_Partner.Afa_Art.Equals("gwg"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("hsv"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("k"))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "Keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("kts"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("lin"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sas"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sb"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("spo"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    WG_Partner.AKHKDatum = bez[2].Replace("\"", "");
                    WG_Partner.Afa_BeginnDatum = WG_Partner.AKHKDatum;
                    WG_Partner.NutzungsdauerMonate = Convert.ToInt32(bez[4].Replace("\"", "")) * 12;
                    WG_Partner.AKHKEndeWj = Convert.ToDouble(bez[6].Replace("\"", ""));
                    
                    double NAfa = Convert.ToDouble(bez[8].Replace("\"", ""));
                    string VergleichEinzelWgSpiegel = bez[0].Replace("\"", "");

                    for (int j = 0; j < listeOriginalAnlagenSpiegel.Count - 1; j++)
                    {
                        try
                        {
                            if (VergleichEinzelWgSpiegel == listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                WG_Partner.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(5).Replace("\"", ""));
                                // Only columns 5, 6, 13 and 14 are read. Column 12 is not read in
                                // this pass.
                                INVEW.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(6).Replace("\"", ""));

                                WG_Partner.StWertWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(14).Replace("\"", ""));
                                WG_Partner.NAfaWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[j].Split(';').ElementAt(0).Replace("\"", ""));

                        }
                    }
                    // Only assets with an addition amount in the spiegel get a 1300 movement. The
                    // check further down repeats this condition and is therefore always true when
                    // reached.
                    if (INVEW.Akhk_Zugang == 0)
                    {
                        // continue skips to the next inventory line without any message.
                        continue;
                    }

                    INVEW.Afa_Zugang = NAfa;
                    WG_Partner.NAfaVj = 0;

                    //BEW
                    BEW.KontoNrNeu = WG_Partner.FibuKonto;
                    // The movement carries the mapped account and the description without quotes
                    // or semicolons.
                    BEW.BuchTxt = WG_Partner.InventarBezeichnung;
                    BEW.Buchungskreis = 0;
                    BEW.WgId = WG_Partner.WgId;
                    BEW.BewegKey = "1";
                    // The raw acquisition date text from column 2 is used, so the date comes from
                    // the inventory line even when it lies before Wj_Beginn.
                    BEW.BewegDatum = WG_Partner.AKHKDatum;
                    BEW.BewegArtNr = "1300";
                    BEW.BewegArtText = "\"Zugang plus\"";
                    BEW.IntNrBeweg = "1";
                    // "e" is used for additions and disposals. Carry-forward, depreciation and
                    // summary movements use "i".
                    BEW.KzIntExt = "e";
                    BEW.StWert = "0";
                    // The amount is spiegel column 6 as current-culture text, so 2500.5 gives
                    // "2500,5" under a German culture. StWert and NAfa stay zero.
                    BEW.AhkBetrag = INVEW.Akhk_Zugang.ToString();
                    BEW.NAfa = 0;

                    if (INVEW.Akhk_Zugang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(BEW);
                        // The counter is only incremented and never reset here, so running
                        // DatenEinlesen twice with the same faktoren counts each addition twice.
                        faktoren.Anzahl_Inventar_Zugang += 1;
                    }
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + WG_Partner.Inventarnummer + Environment.NewLine
                                 + "Bezeichnung: " + WG_Partner.InventarBezeichnung + Environment.NewLine
                                 + "in Zeile: " + i + Environment.NewLine
                                 + Environment.NewLine
                                 + "OK = Nächster Datensatz" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            // Cancel returns to DatenEinlesen, which then runs the disposal pass.
                            return;
                        default:
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Adds a 4100 full-disposal movement for each asset whose spiegel row has a nonzero
        /// Akhk_Abgang, takes its date and Erloes from the disposal file, and counts it in
        /// faktoren.Anzahl_Inventar_Abgang. The amounts are derived from the spiegel year-start
        /// figures and NAfa, not from the year-end columns.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, List<string> listeOriginalAnlagenAbgang, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Loop bounds and parsing follow the master-data pass, and the key is split as in the
            // depreciation pass.
            StringReader sr;
            // Schleife EQU
            for (int i = 1; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                string[] bez;

                Wirtschaftsgut WG_Partner = new Wirtschaftsgut();
                Inventarentwicklung INVEW = new Inventarentwicklung();
                InventarBewegung BEW = new InventarBewegung();


                try
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }


                try
                {

                    //SB-EB - compare
                    WG_Partner.Buchungskreis = 0;
                    string[] bezWG = bez[0].Replace("\"", "").Split(bez[0].Contains("-") ? '-' : '/');
                    long WGNr = Convert.ToInt64(bezWG[0].Replace("\"", ""));

                    // A mapping failure throws into the catch, so the asset gets no disposal
                    // movement and the counter is not raised.
                    WG_Partner.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(WGNr), faktoren.KrWechselAktiv));

                    var Kontovergleich = WG_Partner.FibuKonto.ToString().Split('.');
                    if (Kontovergleich.Length > 1)
                    {
                        WG_Partner.FibuKonto = Convert.ToInt64(Kontovergleich[0]);
                    }

                    WG_Partner.NEU_KontoNummernErweiternKonto(Convert.ToInt64(WG_Partner.FibuKonto), faktoren);

                    //Quell-Raum-Nr
                    if (bezWG.Length == 2)
                    {
                        WG_Partner.WgId = WGNr + bezWG[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        WG_Partner.WgId = WGNr + "";
                    }

                    WG_Partner.Inventarnummer = WG_Partner.WgId;
                    WG_Partner.InventarBezeichnung = bez[1].Replace("\"", "").Replace(";", " ");

                    WG_Partner.Afa_Art = bez[3].Replace("\"", "");

                    if (string.IsNullOrEmpty(WG_Partner.Afa_Art))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("deg"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("d/l"))
                    {
                        WG_Partner.Afa_Art = "2";
                        WG_Partner.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }

                    else if (WG_Partner.Afa_Art.Equals("geb"))
                    {
                        WG_Partner.Afa_Art = "12";
                        WG_Partner.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }

                    else if (WG_Partner.Afa_Art.Equals("gwg"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("hsv"))
                    {
                        WG_Partner.Afa_Art = "4";
                        WG_Partner.Afa_ArtText = "GWG";
                    }
                    else if (WG_Partner.Afa_Art.Equals("k"))
                    {
                        WG_Partner.Afa_Art = "80";
                        WG_Partner.Afa_ArtText = "Keine Afa";
                    }

                    else if (WG_Partner.Afa_Art.Equals("kts"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("lin"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sas"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    else if (WG_Partner.Afa_Art.Equals("sb"))
                    {
                        WG_Partner.Afa_Art = "1";
                        WG_Partner.Afa_ArtText = "Linear";
                    }

                    else if (WG_Partner.Afa_Art.Equals("spo"))
                    {
                        WG_Partner.Afa_Art = "7";
                        WG_Partner.Afa_ArtText = "Pool-GWG";
                    }

                    WG_Partner.AKHKDatum = bez[2].Replace("\"", "");
                    WG_Partner.Afa_BeginnDatum = WG_Partner.AKHKDatum;
                    WG_Partner.NutzungsdauerMonate = Convert.ToInt32(bez[4].Replace("\"", "")) * 12;
                    // AKHKEndeWj is set to 0 here instead of being read from column 6.
                    WG_Partner.AKHKEndeWj = 0;

                    double NAfa = Convert.ToDouble(bez[8].Replace("\"", ""));
                    string VergleichEinzelWgSpiegel = bez[0].Replace("\"", "");

                    for (int j = 0; j < listeOriginalAnlagenSpiegel.Count - 1; j++)
                    {
                        try
                        {
                            if (VergleichEinzelWgSpiegel == listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                WG_Partner.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(5).Replace("\"", ""));
                                INVEW.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(6).Replace("\"", ""));
                                INVEW.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(8).Replace("\"", ""));
                                INVEW.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(10).Replace("\"", ""));
                                // StWertWjBeg from column 12 is the base of the book-value and
                                // depreciation sums below.
                                WG_Partner.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(12).Replace("\"", ""));
                                // StWertWjEnd is fixed at 0, and spiegel columns 13 and 14 are not
                                // read in this pass.
                                WG_Partner.StWertWjEnd = 0;


                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[j].Split(';').ElementAt(0).Replace("\"", ""));

                        }
                    }

                    // Assets without a disposal amount in the spiegel produce no disposal
                    // movement, so the disposal file is only searched for disposed assets.
                    if (INVEW.Akhk_Abgang == 0)
                    {
                        continue;
                    }

                    // Starts at 1 and stops at Count - 1, so the first and the last line of the
                    // disposal file are never searched. If no line matches, BewegDatum and Erloes
                    // keep whatever the new InventarBewegung starts with.
                    for (int j = 1; j < listeOriginalAnlagenAbgang.Count - 1; j++)
                    {
                        try
                        {
                            // The disposal file is matched on the same raw key as the spiegel. Its
                            // column 5 gives the date and column 4 the Erloes, both kept as text
                            // with quotes removed. A line that throws, for example one with too
                            // few columns, is skipped without a message.
                            if (VergleichEinzelWgSpiegel == listeOriginalAnlagenAbgang[j].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                BEW.BewegDatum = listeOriginalAnlagenAbgang[j].Split('\t').ElementAt(5).Replace("\"", "");
                                BEW.Erloes = listeOriginalAnlagenAbgang[j].Split('\t').ElementAt(4).Replace("\"", "");
                                break;
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                    // Afa_Zugang and Buchwert_Zugang take NAfa, and Buchwert_Afa is 0.
                    INVEW.Afa_Zugang = NAfa;
                    INVEW.Buchwert_Zugang = NAfa;
                    INVEW.Buchwert_Afa = 0;
                    // Remaining book value leaving with the asset. With tax value 6000 and NAfa
                    // 1000 this is 5000, which is also what StWert is set to below.
                    INVEW.Buchwert_Abgang = WG_Partner.StWertWjBeg - NAfa;
                    // Accumulated depreciation at disposal is the prior-year total plus this
                    // year's. Example: AKHK 10000, tax value at year start 6000, NAfa 1000 gives
                    // 10000 - 6000 + 1000 = 5000.
                    WG_Partner.NAfaWjEnd = WG_Partner.AKHKBeginnWj - WG_Partner.StWertWjBeg + NAfa;
                    // BEW.NAfa gets the same sum as NAfaWjEnd, which is 5000 in the example above.
                    BEW.NAfa = WG_Partner.AKHKBeginnWj - WG_Partner.StWertWjBeg + NAfa;
                    INVEW.Afa_Abgang = WG_Partner.NAfaWjEnd;
                    // Prior-year depreciation is derived from the spiegel values, not from column
                    // 7 of the inventory line. With the same numbers it is 10000 - 6000 = 4000.
                    WG_Partner.NAfaVj = WG_Partner.AKHKBeginnWj - WG_Partner.StWertWjBeg;

                    //BEW
                    BEW.KontoNrNeu = WG_Partner.FibuKonto;
                    BEW.BuchTxt = WG_Partner.InventarBezeichnung;
                    BEW.Buchungskreis = 0;
                    BEW.WgId = WG_Partner.WgId;
                    BEW.BewegKey = "1";
                    // Self-assignment. The date comes only from the disposal file lookup above.
                    BEW.BewegDatum = BEW.BewegDatum;
                    // Every disposal is written as a full disposal. The code has no case for a
                    // partial one.
                    BEW.BewegArtNr = "4100";
                    BEW.BewegArtText = "\"Vollabgang\"";
                    BEW.IntNrBeweg = "1";
                    BEW.KzIntExt = "e";
                    // StWert is current-culture text, so 6000 - 1000 gives "5000". AhkBetrag is
                    // the Akhk_Abgang amount, so 10000 gives "10000".
                    BEW.StWert = System.Convert.ToString(WG_Partner.StWertWjBeg - NAfa);
                    BEW.AhkBetrag = INVEW.Akhk_Abgang.ToString();

                    // This repeats the check made before the disposal-file search, so it is always
                    // true when reached, and the counter rises once per movement written.
                    if (INVEW.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(BEW);
                        faktoren.Anzahl_Inventar_Abgang += 1;
                    }
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + WG_Partner.Inventarnummer + Environment.NewLine
                                 + "Bezeichnung: " + WG_Partner.InventarBezeichnung + Environment.NewLine
                                 + "in Zeile: " + i + Environment.NewLine
                                 + Environment.NewLine
                                 + "OK = Nächster Datensatz" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            // Cancel returns to DatenEinlesen, which then runs the summary pass.
                            return;
                        default:
                            break;
                    }
                }
            }


        }

        /// <summary>
        /// Adds one 8000 summary movement per inventory line that parses, dated at Wj_Ende. It
        /// carries the year-start tax value, the column 6 amount and spiegel column 13 as NAfa.
        /// Like the depreciation pass, it has no amount filter.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Loop bounds and parsing follow the master-data pass. Afa_Art is not read in this
            // pass.
            StringReader sr;
            // Schleife EQU
            for (int i = 1; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                string[] bez;

                Wirtschaftsgut WG_Partner = new Wirtschaftsgut();
                Inventarentwicklung INVEW = new Inventarentwicklung();
                InventarBewegung BEW = new InventarBewegung();


                try
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch
                {
                    sr = new System.IO.StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                    parser.Delimiters = new String[] { "\t" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;

                    bez = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }


                try
                {

                    //SB-EB - compare
                    WG_Partner.Buchungskreis = 0;
                    string[] bezWG = bez[0].Replace("\"", "").Split(bez[0].Contains("-") ? '-' : '/');
                    long WGNr = Convert.ToInt64(bezWG[0].Replace("\"", ""));

                    // The account must map to a long here as well, even though the summary
                    // movement does not carry the account. A failure skips the movement.
                    WG_Partner.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(WGNr), faktoren.KrWechselAktiv));

                    var Kontovergleich = WG_Partner.FibuKonto.ToString().Split('.');
                    if (Kontovergleich.Length > 1)
                    {
                        WG_Partner.FibuKonto = Convert.ToInt64(Kontovergleich[0]);
                    }

                    WG_Partner.NEU_KontoNummernErweiternKonto(Convert.ToInt64(WG_Partner.FibuKonto), faktoren);

                    //Quell-Raum-Nr
                    if (bezWG.Length == 2)
                    {
                        WG_Partner.WgId = WGNr + bezWG[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        WG_Partner.WgId = WGNr + "";
                    }

                    WG_Partner.Inventarnummer = WG_Partner.WgId;
                    WG_Partner.InventarBezeichnung = bez[1].Replace("\"", "").Replace(";", " ");

                    WG_Partner.AKHKDatum = bez[2].Replace("\"", "");
                    WG_Partner.Afa_BeginnDatum = WG_Partner.AKHKDatum;
                    WG_Partner.NutzungsdauerMonate = Convert.ToInt32(bez[4].Replace("\"", "")) * 12;
                    // Column 6 is read here and later becomes AhkBetrag.
                    WG_Partner.AKHKEndeWj = Convert.ToDouble(bez[6].Replace("\"", ""));
                    double NAfa = Convert.ToDouble(bez[8].Replace("\"", ""));

                    string VergleichEinzelWgSpiegel = bez[0].Replace("\"", "");

                    for (int j = 0; j < listeOriginalAnlagenSpiegel.Count - 1; j++)
                    {
                        try
                        {
                            if (VergleichEinzelWgSpiegel == listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                WG_Partner.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(5).Replace("\"", ""));
                                INVEW.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(6).Replace("\"", ""));
                                INVEW.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(8).Replace("\"", ""));
                                INVEW.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(10).Replace("\"", ""));

                                WG_Partner.StWertWjBeg = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(12).Replace("\"", ""));
                                WG_Partner.StWertWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(14).Replace("\"", ""));
                                // NAfaWjEnd from column 13 becomes the movement's NAfa. If no
                                // spiegel row matches, it and StWertWjBeg stay 0.
                                WG_Partner.NAfaWjEnd = System.Convert.ToDouble(listeOriginalAnlagenSpiegel[j].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[j].Split(';').ElementAt(0).Replace("\"", ""));

                        }
                    }
                    //Afa des Vorjahres
                    INVEW.Afa_BeginnWj = Convert.ToDouble(bez[7].Replace("\"", ""));
                    INVEW.Afa_Zugang = NAfa;

                    //BEW
                    BEW.BewegArtNr = "8000";
                    BEW.BewegArtText = "\"Summe\"";
                    // An asset added and disposed in the same year meets both checks below and
                    // ends with "0" either way.
                    BEW.StWert = WG_Partner.StWertWjBeg.ToString();
                    // The summary shows a tax value of 0 for assets that had no acquisition cost
                    // at year start. It also shows 0 for disposed assets, below.
                    if (WG_Partner.AKHKBeginnWj == 0)
                    {
                        BEW.StWert = "0";
                    }

                    // AhkBetrag comes from column 6 of the inventory line, not from the spiegel.
                    BEW.AhkBetrag = WG_Partner.AKHKEndeWj.ToString();
                    BEW.NAfa = WG_Partner.NAfaWjEnd;
                    // SAfa is 0 for every asset.
                    BEW.SAfa = 0;
                    // Disposed assets report a tax value of 0 in the summary, whatever the
                    // year-start value was.
                    if (INVEW.Akhk_Abgang != 0)
                    {
                        BEW.StWert = "0";
                    }

                    // FoerderErst is an empty string for every asset.
                    BEW.FoerderErst = string.Empty;
                    BEW.Buchungskreis = 0;
                    BEW.WgId = WG_Partner.WgId;
                    BEW.BewegKey = "1";
                    // Dated at Wj_Ende like the depreciation movement, so both share the year-end
                    // date.
                    BEW.BewegDatum = faktoren.Wj_Ende;
                    // Self-assignments. The values were set above.
                    BEW.BewegArtNr = BEW.BewegArtNr;
                    BEW.BewegArtText = BEW.BewegArtText;
                    BEW.IntNrBeweg = "1";
                    BEW.KzIntExt = "i";

                    // Added for every line that reaches this point, whether or not a spiegel row
                    // matched.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(BEW);
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + WG_Partner.Inventarnummer + Environment.NewLine
                                 + "Bezeichnung: " + WG_Partner.InventarBezeichnung + Environment.NewLine
                                 + "in Zeile: " + i + Environment.NewLine
                                 + Environment.NewLine
                                 + "OK = Nächster Datensatz" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                 + Environment.NewLine
                                 + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            // Cancel ends this last pass, so DatenEinlesen returns, and the lists
                            // keep every movement added up to that point.
                            return;
                        default:
                            break;
                    }
                }
            }
        }

        #endregion // Methoden
    }
}
