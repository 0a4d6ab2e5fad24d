/*
 * Adapts a bookkeeping export made of tab-separated text files to the converter's import model. A
 * fixed set of read-only flags tells the caller which import options apply, and CanConvert and
 * SetControls decide from file names and a provider name whether this adapter applies.
 * MandantenstammAusWirtschaftsjahr builds one Mandantenstamm from the bookings file name, from key
 * accounts found in the accounts file and, if present, from a saved client CSV. DatenEinlesen then
 * finds the accounts, person-accounts and bookings files under the import path and runs
 * SachKonten, PersonenKonten and Buchungen in that order. Each of these fills lists on the shared
 * ThirdPartyProvidersImport, and rejected rows go to static hint lists on that type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider with no base class, so NameDerKlasse yields the default
    /// ToString result, the fully qualified type name. The only settable state is encoding, which
    /// defaults to code page 1252 and is read by every method that opens a file, plus a few boolean
    /// auto-properties.
    /// </summary>
    class LexOffice : IThirdPartyProvider
    {
        #region public bool

        //-- public GetSet EncodingType
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        #endregion

        #region public string

        //-- getter BuchungsArt Anzeige im Report
        public string Aufbereitungsart
        {
            // Fixed label for the report; it does not depend on any input.
            get { return "BSL 4"; }
        }
        #endregion

        #region #region public get GetSet bool

       //-- public GetSet Aktiv: ja/nein 
        public bool Automatically { get; set; } = false;
        // Mappe für Zuerstellung von Mandantenstamm wird geöffnet
        public bool cbx_Aufbereitung_Enabled { get; set; } = false;
        // Buchungskreisverwaltung ja/nein
        public bool Buchungskreisverwaltung { get; set; } = false;
        // Controlling
        public bool Controlling_Verwaltung
        {
            // Fixed capabilities with getters only: controlling is reported on, and tax-key
            // handling (next property) off.
            get { return true; }
        }    // public GetSet Steuerschlüsselverwaltung
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }  //-- '------------------------------
        //-- Provider - Import

        #region Checkbox: AnlagenBuchhaltung

        // Checkbox: AnlagenBuchhaltung wird aktiviert/deaktiviert
        public bool chk_Anlagenbuchhaltung_Enabled
        {

            // Asset accounting is reported as both disabled and unchecked.
            get { return false; }
        }
        // Checkbox: Anlagenbuchhaltung wird auf checked/unchecked gesetzt.
        public bool chk_Anlagenbuchhaltung_Checked
        {

            get { return false; }
        }

        #endregion
        #region Checkbox: Buchungen

        // Checkbox: Buchungen wird aktiviert/deaktiviert
        public bool chk_Buchungen_Enabled
        {

            // Bookings, debtors, financial accounting, creditors and general-ledger accounts are
            // all reported enabled and checked by the getter pairs that follow.
            get { return true; }

        }
        // Checkbox: Buchungen wird auf checked/unchecked gesetzt.
        public bool chk_Buchungen_Checked
        {

            get { return true; }

        }


        #endregion
        #region Checkbox: Debitoren
        // Checkbox: Debitoren wird aktiviert/deaktiviert. 
        public bool chk_Debitoren_Enabled
        {

            get { return true; }
        }
        // Checkbox: Debitoren wird auf checked/unchecked gesetzt. 
        public bool chk_Debitoren_Checked
        {

            get { return true; }

        }


        #endregion
        #region Checkbox: Finanzbuchhaltung

        // Checkbox: Finanzbuchhaltung wird aktiviert/deaktiviert
        public bool chk_Finanzbuchhaltung_Enabled
        {

            get { return true; }
        }
        // Checkbox: Finanzbuchhaltung wird auf checked/unchecked gesetzt.
        public bool chk_Finanzbuchhaltung_Checked
        {

            get { return true; }

        }

        #endregion
        #region Checkbox: Kreditoren
        // Checkbox: Kreditoren wird aktiviert/deaktiviert.
        public bool chk_Kreditoren_Enabled
        {

            get { return true; }
        }
        // Kreditoren wird auf checked/unchecked gesetzt.
        public bool chk_Kreditoren_Checked
        {

            get { return true; }

        }
        #endregion
        #region Checkbox: Mandant

        // Checkbox: Mandant wird aktiviert/deaktiviert
        public bool chk_Mandant_Enabled
        {
            // Mandant is the one option reported as disabled while checked: Enabled returns false
            // and Checked returns true.
            get { return false; }

        }
        // chk_Mandant wird auf checked/unchecked gesetzt.
        public bool chk_Mandant_Checked
        {
            get { return true; }

        }
        #endregion
        #region Checkbox: OpListen

        // Checkbox: OpListen wird aktiviert/deaktiviert
        public bool chk_OpListen_Enabled
        {

            // Open-item lists and balance lists are reported disabled and unchecked, like asset
            // accounting.
            get { return false; }
        }
        // Checkbox: OpListen wird auf checked/unchecked gesetzt.
        public bool chk_OpListen_Checked
        {

            get { return false; }

        }
        #endregion
        #region Checkbox: Sachkonten

        // Checkbox: Sachkonten wird aktiviert/deaktiviert
        public bool chk_Sachkonten_Enabled
        {

            get { return true; }
        }
        // Checkbox: Sachkonten wird auf checked/unchecked gesetzt.
        public bool chk_Sachkonten_Checked
        {

            get { return true; }

        }
        #endregion
        #region Checkbox: SaldenListen

        // Checkbox: SaldenListen wird aktiviert/deaktiviert
        public bool chk_SaldenListen_Enabled
        {

            get { return false; }
        }
        // Checkbox: SaldenListen wird auf checked/unchecked gesetzt.
        public bool chk_SaldenListen_Checked
        {

            get { return false; }

        }
        #endregion

        //-- '------------------------------
        //-- Enabled - Bilanzprüfung
        public bool Dokumente_Aufbereiten { get; } = false;

        //-- '------------------------------
        //-- Enabled - Freie_Felder
        public bool FreieFelder { get; } = false;

        //-- '------------------------------
        //-- Enabled - SkipKonten_Standard
        //-- Button, "Konten entfernen" unterhalb der TreeView
        public bool skipKonten_Standard { get; } = true;

        //-- '------------------------------
        //-- Enabled - Praefix_Freischalten
        //-- Checkbox für die Durchführung einer händisch einzugebenden Präfix von 
        //-- Debitoren und Kreditoren
        public bool Praefix_Freischalten
        { get; } = false;

        //-- '------------------------------
        #region Checkbox: Praefix_Chk_Ersetzen

        //-- Enabled - Praefix_Chk_Ersetzen_Checked
        //-- es wird der autom. ermittelte Debitoren-/Kreditoren-Präfix Value ersetzt
        //-- durch die gewählte Eingabe.
        public bool Praefix_Chk_Ersetzen_Checked
        { get; } = false;

        // Enabled - chk_Praefix_Ersetzen aktiv/inaktiv
        public bool Praefix_Chk_Ersetzen_Enabled
        { get; } = false;

        #endregion

        #region Checkbox: Praefix_Chk_Voranstellen

        //-- Enabled - Präfix_Chk_Voranstellen
        //-- es wird der autom. ermittelte Debitoren-/Kreditoren-Präfix Value
        //-- um die ausgewählte Zahl verlängert.
        public bool Praefix_Chk_Voranstellen_Checked
        { get; } = false;

        // Enabled - chk_Voranstellen aktiv/inaktiv
        public bool Praefix_Chk_Voranstellen_Enabled
        { get; } = false;

        #endregion

        #region Textbox: Praefix_Txt_Debitoren / Praefix_Txt_Kreditoren

        // TextBox: Txt für Präfix Debitoren: Value
        public int Praefix_Txt_Debitoren_Value
        { get; } = 0;

        // TextBox: Txt für Präfix Kreditoren: Value
        public int Praefix_Txt_Kreditoren_Value
        { get; } = 0;

        #endregion

        #region Ab hier -  private readonly string

        // Name der Klasse
        public string NameDerKlasse
        {
            // With no ToString override, this is the fully qualified type name; callers apply
            // Split('.').Last() to get the bare class name for Kurzbezeichnung, Provider and error
            // messages.
            get { return this.ToString(); }
        }

        #endregion
        #endregion  // public und private

        #region //-- Routinen - Raum
        /// <summary>
        /// Returns true only if the paths include at least one file whose name contains the
        /// bookings marker and at least one whose name contains the accounts marker, in any order.
        /// Only the file name is tested, lowercased first, so case in the export does not matter.
        /// FileInfo does not touch the disk here, so the files need not exist, and an empty
        /// sequence yields false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            System.IO.FileInfo fiImport;
            
            string ImportBuchungen1 = "export_buchungen_von";
            string ConvertToCSV1 = "export_konten_von";

            bool bBuchungen = false;
            bool bKonten = false;

            foreach (string sFile in FremdanbieterInfos)
            {
                fiImport = new FileInfo(sFile);

                // Both checks run for every path, so one file name that contained both markers
                // would set both flags by itself.
                if (fiImport.Name.ToLower().Contains(ImportBuchungen1))
                {
                    bBuchungen = true;
                }
                if (fiImport.Name.ToLower().Contains(ConvertToCSV1))
                {
                    bKonten = true;
                }
            }
            // The non-short-circuit & yields true only when both flags were set; a bookings file
            // alone gives true & false, so false.
            return bBuchungen & bKonten;
        }

        // Provider-Namen
        public List<string> EmbeddedProvider()
        {
            // The names this adapter answers to; SetControls compares against them.
            List<string> names = new List<string>() { "LexOffice", "Lexware Office" };
            return names;
        }

        // Programmauswahl
        public bool SetControls(string ProviderName)
        {

            // Linear search with an exact, case-sensitive comparison, so a null or differently
            // cased ProviderName gives false. The list is rebuilt on each call.
            bool result = false;
            
            // Bestätigung für Provider - Name gefunden
            List<string> names = EmbeddedProvider();
            foreach (string n in names)
            {
                if (n == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        // Mandantenstamm aus den Exportdateien des Wirtschaftsjahres ermitteln
        #region bool Stammdaten(Provider, ErkennungArt, PathZeitraum) - Daten vergleichen 
        
        #region Import von den Sachkonten_Pattern, PersonenkontenDebitoren_Pattern, PersonenkontenKreditoren_Pattern, Buchungen

        // LexOffice
        // Trennzeichen: Zeilenidentifikation -> Zeilenumbruch
        // | Trennzeichen: Spaltenidentifikation -> <tab>
        #endregion

        // Analyse = ausführen....
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            // Builds exactly one Mandantenstamm per call and returns it in a list, on every return
            // path. The steps are an optional manual check, then (if Result is true) the period
            // from the bookings file name, then key accounts from the accounts file, then the
            // saved client CSV. All steps work on the same object, so later steps see what earlier
            // ones set.
            Analyse analyse = new Analyse();

            List<Mandantenstamm> mandantenliste = new List<Mandantenstamm>();

            Mandantenstamm m = new Mandantenstamm();

            List<string> mstring = new List<string>();

            // Only the literal "manuell" triggers the manual check, whose outcome is read back
            // from Result below; any other mode, including null, just marks the Mandantenstamm as
            // successful.
            if (ErkennungArt == (string)"manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, m);
            }
            else
            {
                m.Result = true;
            }

            // When the check failed, ErrorResult decides. "OK" returns the unfinished
            // Mandantenstamm at once. Any other answer falls through, skips the file analysis
            // because Result is still false, and still reaches the saved client CSV step.
            if (m.Result == false)
            {
                if ((string)analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenliste.Add(m);
                    return mandantenliste;
                }
            }

            if (m.Result == true)
            {
                List<string> stringAll = new List<string>();
                // Collects bookings files from the whole folder tree to make sure the fiscal year
                // is unambiguous.
                stringAll = Directory.EnumerateFiles(PathZeitraum, "Export_Buchungen_von*.txt".ToLower(), SearchOption.AllDirectories).ToList<string>();

                #region // -- es sind mehr als 1 Datei für Wirtschaftsjahre gefunden worden 
                // Two or more bookings files mean several fiscal years in one tree. The error is
                // reported with the count and the bare class name, and the Mandantenstamm is
                // returned with an empty Mandantennummer and Result false. Zero files pass this
                // check and are handled by the try below.
                if (stringAll.Count > 1)
                {
                    m.Error_AnzahlJahre_Result(stringAll.Count, NameDerKlasse.Split('.').Last());
                    stringAll.Clear();
                    m.Mandantennummer = string.Empty;
                    m.Result = false;
                    mandantenliste.Add(m);
                    return mandantenliste;
                }
				#endregion
                List<string> stringarray = new List<string>();

                #region Stammdaten Allgemein und Export_Buchungen_von

                //-- HInweis Sachkonten = Pattern_Sachkonto = "Export_Konten_von_*.txt"
                //--       Buchungen = Pattern_Buchungen = "Export_Buchungen_von*.txt"

                //-- Durchsuchen mit dem einzigen "Export_Buchungen_von*.txt" - File alle Felder
                //-- und Auflisten in "m"
                #region // -- ist nur 1 Datei für "Export_Buchungen_von*.txt" -File vorhanden
                try
                {
					// With no bookings file, FirstOrDefault gives null, the FileInfo constructor
					// throws and the catch below runs. The search is repeated here rather than
					// reusing the list cleared above.
					System.IO.FileInfo file = new System.IO.FileInfo(Directory.EnumerateFiles(PathZeitraum, "Export_Buchungen_von*.txt".ToLower(),
									   SearchOption.AllDirectories).ToList().FirstOrDefault());

                    string fileFullName = file.FullName;

					string name = file.Name;
                    // The name is cut at underscores. Segment 3 holds the start date and segment 5
                    // the end date, each as year-month-day split by '-', and segment 4 is skipped.
                    // For a name shaped like Export_Buchungen_von_YYYY-MM-DD_x_YYYY-MM-DD.txt, the
                    // start parts are YYYY, MM and DD. Fewer than six segments or fewer than three
                    // date parts throw into the catch.
                    string[] NameAufteilung = name.Split('_');
                    string[] NameDatumBeginn = NameAufteilung[3].Split('-');
                    string[] NameDatumEnde = NameAufteilung[5].Split('-');

                    m.WjBeginnJahr = NameDatumBeginn[0];
                    m.WjBeginnMonat = NameDatumBeginn[1];
                    m.WjBeginnTag = NameDatumBeginn[2];
                    m.Jahr = m.WjBeginnJahr;
                    m.WjBeginn = (m.WjBeginnTag + "." + m.WjBeginnMonat + "." + m.WjBeginnJahr);
                    m.WjEndeJahr = NameDatumEnde[0];
                    m.WjEndeMonat = NameDatumEnde[1];
                    // The end day is the last dash part and still carries the extension, so ".txt"
                    // is removed. WjBeginn and WjEnde are built in day.month.year order.
                    m.WjEndeTag = NameDatumEnde[2].Replace(".txt", string.Empty);
                    m.WjEnde = (m.WjEndeTag + "." + m.WjEndeMonat + "." + m.WjEndeJahr);

                    // Kurzbezeichnung, Name1 and Provider all take the bare class name.
                    m.Kurzbezeichnung = NameDerKlasse.Split('.').Last();
                    m.Name1 = m.Kurzbezeichnung;
                    // The folder of the bookings file becomes the original accounting path.
                    m.PathOriginalFibu = file.DirectoryName;
                    m.Provider = NameDerKlasse.Split('.').Last();
                    m.Result = true;
                }
                catch (Exception ex)
                {
                    // Any failure in this block is shown as an information box. The Mandantenstamm
                    // is then replaced by a fresh one, so the Result set earlier is lost, and the
                    // account analysis below runs on the new object.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    m = new Mandantenstamm();
                }

                #endregion
                #endregion
                #region Liste der Konten = leere Spalten geben hier keinem Konto eine Identifikation
                // Pattern Export_Konten_von_*.txt
                try
                {
                    #region Ermittlung Konten + Art++
                    // gibt es die Datei für den Mandant........//  Konten
                    List<string> listePathKonten = new List<string>();
                    List<string> arrKonten = new List<string>();

                    // Only the first accounts file found is read, with the class encoding. Every
                    // line is scanned, including a header line if the file has one.
                    listePathKonten = Directory.EnumerateFiles(PathZeitraum, "Export_Konten_von_*.txt".ToLower(),
                                   SearchOption.AllDirectories).ToList().ToList();

                    if (listePathKonten.Count > 0)
                    {
                        // ElementAt is the column whose account name is matched; ErstementAsZahl
                        // is the column whose account number is taken.
                        int ElementAt = 1;
                        int ErstementAsZahl = 0;

                        string sBank = string.Empty;
                        string sDebitoren = string.Empty;
                        string sTransit = string.Empty;
                        string sKasse = string.Empty;
                        string sEDV = string.Empty;
                        string sSVK = string.Empty;
                        string sVerbindlichkeiten = string.Empty;

                        arrKonten = File.ReadAllLines(listePathKonten[0], encoding).ToList<string>();

                        // Each of the seven loops scans from the top and keeps the first row whose
                        // name column, unquoted and lowercased, starts with its prefix. If no row
                        // matches, the variable stays empty. Convert.ToInt64 normalises the
                        // number: a cell "01200", with quotes removed, becomes "1200". A
                        // non-numeric number cell throws.
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            // A row with only one column makes ElementAt(1) throw, which ends the
                            // whole account analysis through the catch below and leaves the later
                            // fields unset.
                            if (arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("bank") == true)
                            {
                                sBank = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sBank = Convert.ToString(Convert.ToInt64(sBank));
                                break;
                            }

                        };
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            if(arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus") == true)
                            {
                                sDebitoren = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sDebitoren = Convert.ToString(Convert.ToInt64(sDebitoren));
                                break;
                            }
                            
                        }
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            if (arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("transit") == true)
                            {
                                sTransit = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sTransit = Convert.ToString(Convert.ToInt64(sTransit));
                                break;
                            }

                        };
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            if (arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("kasse") == true)
                            {
                                sKasse = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sKasse = Convert.ToString(Convert.ToInt64(sKasse));
                                break;
                            }

                        };
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            if (arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("edv") == true)
                            {
                                sEDV = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sEDV = Convert.ToString(Convert.ToInt64(sEDV));
                                break;
                            }
                        };
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            if (arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten") == true)
                            {
                                sSVK = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sSVK = Convert.ToString(Convert.ToInt64(sSVK));
                                break;
                            }
                        };
                        for (int i = 0; i < arrKonten.Count; i++)
                        {
                            if (arrKonten[i].Split('\t').ElementAt(ElementAt).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus") == true)
                            {
                                sVerbindlichkeiten = arrKonten[i].Split('\t').ElementAt(ErstementAsZahl).Replace("\"", string.Empty);
                                sVerbindlichkeiten = Convert.ToString(Convert.ToInt64(sVerbindlichkeiten));
                                break;
                            }

                        };

                        // The seven numbers found, empty ones included, go to SkrParameter in the
                        // fixed order that method takes them.
                        m.SkrParameter(m, sBank, sDebitoren, sTransit, sKasse, sEDV, sSVK, sVerbindlichkeiten);

                        // Person accounts are taken as one digit longer than ledger accounts,
                        // reading LaengeSachkonten as it stands after SkrParameter: "4" gives "5".
                        // A non-numeric length throws into the catch.
                        m.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(m.LaengeSachkonten) + 1);
                    
                        m.Art_Laenge_Sachkonten = "ermittelt";
                        m.Art_Laenge_Personenkonten = "Sachkonten +1";
                    }
                    #endregion
                    listePathKonten.Clear();
                    arrKonten.Clear();

                }
                catch (Exception)
                {
                }
                #endregion
            }

            #region Importdatei Export_Mandanten
            // gibt es die Datei für den Mandant....
            mstring = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv",
                               SearchOption.AllDirectories).ToList<string>();

            // The saved client file is looked for in any subfolder. When found, every match is
            // handed to MandantenstammGespeichert, which fills the same Mandantenstamm. This step
            // also runs after a failed check that ErrorResult did not answer with "OK".
            if (mstring.Count > 0)
            {
                m.MandantenstammGespeichert(m, mstring);
            }
            #endregion

            mandantenliste.Add(m);

            return mandantenliste;


        }
        #endregion
        #endregion
        /// <summary>
        /// Entry point for the actual import. It picks at most one file of each kind, and only when
        /// the matching option in faktoren is checked. It then fills thirdPartyProvidersImport
        /// through SachKonten, PersonenKonten and Buchungen in that order. A kind with no file or
        /// an unchecked option is skipped.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            string sueatKontenPath = string.Empty;
            string personenKontenPath = string.Empty;
            string buchungenPath = string.Empty;

			// All .txt files below Path_Import are scanned. If several files of one kind exist,
			// the one enumerated last wins, because each match overwrites the stored path.
			foreach (string sFile in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(),
																 SearchOption.AllDirectories).ToList<string>())
			{
				file = new FileInfo(sFile);

				string filename = file.Name.ToLower();

                // The kinds are told apart by lowercased substrings. The person-accounts marker
                // does not contain the accounts marker, so the order of these checks cannot
                // misclassify a file.
                if (filename.Contains("export_konten_von"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        sueatKontenPath = file.FullName;
					}
				}
                else if (filename.Contains("export_personenkonten_von"))
                {
                    // Person accounts are read when either debtors or creditors are checked.
                    // PersonenKonten then sorts each row into one of the two lists whichever
                    // option was set.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
						personenKontenPath = file.FullName;
                    }
                
                }
                else if (filename.Contains("export_buchungen_von"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
				        buchungenPath = file.FullName;
				    }
				}
			}

            if (!string.IsNullOrEmpty(sueatKontenPath))
            {

                SachKonten(sueatKontenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            }
            if (!string.IsNullOrEmpty(personenKontenPath))
            {
                PersonenKonten(personenKontenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            
            if (!string.IsNullOrEmpty(buchungenPath))
            {
                Buchungen(buchungenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            
		}



        #region GetData
        // Sachkonten einlesen, Unterkonten getrennt erfassen

        private void SachKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
			// Reads the ledger-account file row by row after its header. dictAltSachkonten records
			// each normalised old number, so a repeated number later in the file is skipped
			// without a message. Accepted accounts go to ListeStammSachkonten and sub-accounts to
			// ListeStammUnterkonten.
			Dictionary<string, string> dictAltSachkonten = new Dictionary<string, string>();

            // PrepareData is asked to split on tabs; column 0 is the account number and column 1
            // its name, both unquoted below.
            List<string[]> data = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            int inext = 1;

            foreach (var item in data.Skip(1))
            {
                // Sachkonto and Unterkonto are new for each row, so nothing carries over between
                // rows.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                // inext counts the file rows with the header as row 1, so the row number passed to
                // error reporting is the line of this row in the file.
                int zeile = ++inext;

                try
                {
                    // GlobalData
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.AltKonto = item[0].Replace("\"", "");
					// double
					double result_Alt;
					// The old number is normalised through double parsing, so "01200" becomes
					// "1200" and zero-padded and plain forms count as the same key. A value that
					// does not parse is kept as text.
					bool result_Alt_boolean = double.TryParse(sachkonto.AltKonto, out result_Alt);
					if (result_Alt_boolean == true)
					{
						sachkonto.AltKonto = result_Alt.ToString();
					}

					if (!dictAltSachkonten.ContainsKey(sachkonto.AltKonto))
                    {
						dictAltSachkonten.Add(sachkonto.AltKonto, "alt");
						// Konverter_Konto_Kontenplan maps the old number into the target chart.
						// Its result may carry a sub-account after a dot, which is handled next.
						sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        sachkonto.KURZBEZ = item[1].Replace("\"", ""); ;
                        sachkonto.BEZEICHNUNG = item[1].Replace("\"", ""); ;
                        string[] sachkontenteilen = sachkonto.KONTO.Split('.');

                        // A dot in the converted number marks a sub-account. A result "1200.5"
                        // gives KONTO "1200", while the part "5" and the name go to
                        // UnterkontoSachkontoErmitteln, and the Sachkonto's names are cleared.
                        // Convert.ToInt64 of Mandant_Nummer_Neu throws into the catch if that
                        // value is not an integer.
                        if (sachkontenteilen.Length > 1)
                        {
                            sachkonto.KONTO = sachkontenteilen[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sachkontenteilen[1], sachkonto.BEZEICHNUNG, sachkontenteilen[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        double result;
                        // A non-numeric conversion result means the account was not found in the
                        // chart. Without a chart change, the Sachkonto is marked rejected and
                        // added to the static hint list for the report. With a chart change, it is
                        // dropped silently.
                        if (double.TryParse(sachkonto.KONTO, out result))
                        {
                            // Konto gemäß Sachkonten_Nummern_Erzeugen prüfen
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }
                        else // = 0...keine Zahl gefunden?!
                        {
                            if (faktoren.KrWechselAktiv == false)
                            // immer noch 0 = Konto nicht gefunden im Kontenplan
                            // Behandlung Kontenplan (IKR/SKR03/SKR04 => nicht gefunden)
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

                        // Gestaltung der neuen Kontonummer beendet
                        // Expertencockpit - ChartOfAccounts #KontoNodes#
                        if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            // Only accounts whose old number times Multiplikator_Sachkonten lies
                            // below the start of the debtor range are kept, as type "S". For
                            // example, old 1200 times 10 is 12000, which is kept if
                            // Neu_Skr_Von_Debitoren is 100000. Rows at or above that start are
                            // dropped without a message. The check uses the old number, not the
                            // converted one, and a non-integer old number throws into the catch.
                            sachkonto.TypKonto = "S";
							thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                            // The Unterkonto is added only when its record type is "UK", which is
                            // checked after UnterkontoSachkontoErmitteln may have set it.
                            if (unterkonto.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult gets the row number and decides: "OK" skips this row and goes
                    // on, while anything else ends the method at once, leaving both lists
                    // unsorted.
                    if ((string)sachkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            // Nummerierung passend
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			// Both lists are sorted by numeric KONTO over all entries they hold, not only the ones
			// added now. A non-integer KONTO throws here, outside the row-level error handling.
			thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}

        // Personenkonten einlesen und auf Debitoren/Kreditoren verteilen
        private void PersonenKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
			// Turns each person-account row after the header into a Personenkonto for the debtor
			// or creditor list. Unlike SachKonten, rows are not checked for repeated old numbers.
			Dictionary<string, string> dictAltSachkonten = new Dictionary<string, string>();

			List<string[]> data = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            int inext = 1;

            foreach (var item in data.Skip(1))
            {
                Personenkonto personenkonto = new Personenkonto();

                // Same numbering as in SachKonten: the header is row 1, so the first data row
                // reports as 2.
                int zeile = ++inext;

                try
                {
                    // 0.Konto
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.AltKonto = item[0].Replace("\"", "");
					// double
					double result_Alt;
					bool result_Alt_boolean = double.TryParse(personenkonto.AltKonto, out result_Alt);
					if (result_Alt_boolean == true)
					{
						personenkonto.AltKonto = result_Alt.ToString();
					}

					// Konverterung - neue Kontonummer
					personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    
                    double result;
                    if (double.TryParse(personenkonto.KONTO, out result))
                    {
						// Only a numeric converted number gets this far. A multiplier above 1
						// scales it: KONTO 10000 with Multiplikator_Personenkonten 10 becomes
						// 100000. A multiplier of 1 or less leaves it unchanged.
						if (faktoren.Multiplikator_Personenkonten > 1)
						{
							// alles, was ungleich 1 ist... = *100 oder *1000
							personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
						}
						// The scaled number must lie between the start of the debtor range and the
						// end of the creditor range, both inclusive. Outside that range a dialog
						// is shown for this row: OK records the account in the static hint list
						// and goes on, and any other answer ends the method without sorting.
						if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
							Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
						{
							DialogResult resultPOP = personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten");

							if (resultPOP == DialogResult.OK)
							{
								// dem Protokoll wird mitgeteilt, die Multiplizieren-Funktion hat nicht mehr funktioniert.
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
								continue;
							}
							else
							{
								return;
							}
						}
                    }
                    else// = 0...keine Zahl gefunden?!
						// immer noch 0 = Konto nicht gefunden
						// Behandlung Kontenplan (IKR/SKR03/SKR04 => nicht gefunden)
					{
                        // A non-numeric number means the account was not found. It is rejected and
                        // listed when there is no chart change, and ignored when there is one.
                        if (faktoren.KrWechselAktiv == false)
                        {
							personenkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
							continue;
						}
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            // wird ignoriert wegen wahrscheinlich nicht bekannt/vorhanden um 1.000/100
                            continue;
                        }
                    }
                    // Gestaltung der neuen Kontonummer beendet


					// 1.Bezeichnung
					personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
					// An empty name is replaced by a fixed text, and KURZBEZ takes the same value.
					// Columns 4 to 8 are read by fixed index, so a row with fewer than nine
					// columns throws into the catch. Columns 2 and 3 are not read.
					if (string.IsNullOrEmpty(personenkonto.BEZEICHNUNG))
					{
						personenkonto.BEZEICHNUNG = "automatische Anlage";
					}
					personenkonto.KURZBEZ = personenkonto.BEZEICHNUNG;
					// 4.Strasse
					personenkonto.STRASSE = item[4].Replace("\"", "");
					// 5.PLZ
					personenkonto.PLZ = item[5].Replace("\"", "");
					// 6.Ort
					personenkonto.ORT = item[6].Replace("\"", "");
					// 7.Land
					personenkonto.LAND = item[7].Replace("\"", "");
					// 8.UST_ID_Nummer
					personenkonto.USTID = item[8].Replace("\"", "");

					//  Bankverbindungen
					if (item.Length > 9)
					{
						// Bank name, IBAN and SWIFT in columns 9 to 11 are optional and are read
						// only as far as the row reaches.
						personenkonto.BANKNAME1 = item[9].Replace("\"", "");
						if (item.Length > 10) { personenkonto.IBAN1 = item[10].Replace("\"", ""); }
						if (item.Length > 11) { personenkonto.SWIFT1 = item[11].Replace("\"", ""); }
					}

					// Kreditoren & Debitoren

					// Expertencockpit - ChartOfAccounts #DebitoNodes#
					if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
					{
						// Accounts below the start of the creditor range are debtors and all
						// others creditors. With Neu_Skr_Von_Kreditoren 70000, KONTO 10000 goes to
						// debtors and 70000 to creditors.
						thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
					}
					else
					{
						// Expertencockpit - ChartOfAccounts #KreditorNodes#
						thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
					}
				}
                catch (Exception ex)
                {
                    // As in SachKonten, "OK" skips the row and anything else returns before
                    // sorting.
                    if ((string)personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
			// Sorts the complete debtor and creditor lists by numeric account number.
			thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}

        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

			// Reads the bookings file with its first row as header, and finds columns by header
			// name, so their order in the file may vary. Each data row becomes one Buchung in
			// ListeBuchung, followed by at most one tax booking built from the row's tax columns.
			// Rows are skipped for skip accounts, rejected accounts, a missing Sollkonto column or
			// a zero amount.
			List<string[]> data = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            // zeile is 0 only for the first row, which is taken as the header. It then counts
            // rows, so the first data row reports as 2 in errors.
            int zeile = 0;

            Dictionary<string, int> dictHeader = new Dictionary<string, int>();
            foreach (var item in data)
            {
                if (zeile == 0)
                {
                    if (dictHeader.Count == 0)
                    {
                        for (int i = 0; i < item.Length; i++)
                        {
                            // Keys are the header cells as read, and a repeated header name keeps
                            // its first column. Lookups below succeed only when a cell equals the
                            // given name exactly.
                            if (!dictHeader.ContainsKey(item[i]))
                            {
                                dictHeader.Add(item[i], i);
                            }
                        }
                    }
                    zeile++;
                }
                else
                {
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    // Steuerkonto
                    string stSoll = "";
                    string stHaben = "";
                    // Steuerbetrag
                    string stBetragSoll = "";
                    string stBetragHaben = "";


                    zeile++;

                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // GegenSoll
                        int ownInext;
                        // AltSoll
                        if (dictHeader.TryGetValue("Sollkonto", out ownInext))
                        {
                            buchung.AltKonto = item[ownInext].Replace("\"", "");
							// double
							double result_Alt;
							bool result_Alt_boolean = double.TryParse(buchung.AltKonto, out result_Alt);
							if (result_Alt_boolean == true)
							{
								buchung.AltKonto = result_Alt.ToString();
							}

							// Konto
							bool skipKonto = false;
                            double SKonto;

                            // The skip check gets the number in integer form when it parses as a
                            // number, and the raw text otherwise. A skipped account drops the
                            // whole row without a message.
                            if (double.TryParse(buchung.AltKonto, out SKonto) == true)
                            {
                                skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skipKonto)
                            {
                                // skipkonto - skipKonten_Standard
                                continue;
                            }

                            // Ermitteln_Konto converts the old account and may set Abgelehnt. In
                            // that case the row goes to the static hint list and nothing of it is
                            // imported. The same Unterkonto object is passed to both account
                            // lookups.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                        else
                        {
                            // Without a Sollkonto column every row is skipped here, so nothing is
                            // imported.
                            continue;
                        }
                        // AltHaben
                        if (dictHeader.TryGetValue("Habenkonto", out ownInext))
                        {
                            // The Haben column is optional; if it is missing, GEGENKONTO is not
                            // set here. The counter account is converted by Ermitteln_Gegenkonto,
                            // which may also reject the row.
                            buchung.AltGegenkonto = item[ownInext].Replace("\"", "");
							// double
							double result_Alt;
							bool result_Alt_boolean = double.TryParse(buchung.AltGegenkonto, out result_Alt);
							if (result_Alt_boolean == true)
							{
								buchung.AltGegenkonto = result_Alt.ToString();
							}

							// Konto, auch die UstKonten
							buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }

                        }
                        // Belegnr
                        if (dictHeader.TryGetValue("Buchungsnummer", out ownInext))
                        {
                            buchung.Buchungssatznummer = item[ownInext].Replace("\"", "");
                        }

                        // Datum
                        if (dictHeader.TryGetValue("Buchungsdatum", out ownInext))
                        {
                            string[] datumStrings = item[ownInext].Replace("\"", "").Split('.');

                            // Booking dates come as day.month.two-digit year. The year is prefixed
                            // with "20", so dd.mm.yy becomes dd.mm.20yy. A value with fewer than
                            // three dot parts throws, and one that then does not parse as a date
                            // leaves the month and year fields unset.
                            buchung.BUCHUNGSDATUMTAG = datumStrings[0] + "." + datumStrings[1] + ".20" + datumStrings[2];
                            DateTime dt;
                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out dt))
                            {
                                // The fiscal-year month is computed relative to Wj_Beginn; the
                                // calendar month and year come from the date itself.
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                        }

                        // Belegdatum
                        if (dictHeader.TryGetValue("Belegdatum", out ownInext))
                        {
                            string[] datumStrings = item[ownInext].Replace("\"", "").Split('.');

                            buchung.BELEGDATUM = datumStrings[0] + "." + datumStrings[1] + ".20" + datumStrings[2];
                            DateTime dt;
                            if (DateTime.TryParse(buchung.BELEGDATUM, out dt))
                            {
                                // The document date is built the same way and, if it parses, is
                                // checked by BelegdatumsPruefung_mit_BuchungsdatumTag.
                                buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            }
                        }

                        if (dictHeader.TryGetValue("Belegnummer", out ownInext))
                        {
                            buchung.BELEGNR = item[ownInext].Replace("\"", "");
                        }

                        // Text
                        if (dictHeader.TryGetValue("Buchungstext", out ownInext))
                        {
                            buchung.BUCHUNGSTEXT = item[ownInext].Replace("\"", "");
                        }



                        // Kost1
                        if (dictHeader.TryGetValue("KSt", out ownInext))
                        {
                            buchung.KOST1 = item[ownInext].Replace("\"", "");
                            buchung.GKOST1 = item[ownInext].Replace("\"", "");
                            // Cost centre 1 is copied to KOST1 and GKOST1. If it is a key of
                            // Dict_Kost1, both are replaced by the mapped value, and unknown
                            // values stay as read. KT feeds KOST2 and GKOST2 the same way through
                            // Dict_Kost2.
                            if (!string.IsNullOrEmpty(buchung.KOST1) && kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                            {
                                buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                                buchung.GKOST1 = buchung.KOST1;
                            }

                        }

                        // Kost2
                        if (dictHeader.TryGetValue("KT", out ownInext))
                        {
                            buchung.KOST2 = item[ownInext].Replace("\"", "");
                            buchung.GKOST2 = item[ownInext].Replace("\"", "");
                            if (!string.IsNullOrEmpty(buchung.KOST2) && kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                            {
                                buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                                buchung.GKOST2 = buchung.KOST2;
                            }
                        }

                        // Betrag - positiv=soll && negativ=haben
                        if (dictHeader.TryGetValue("Buchungsbetrag", out ownInext))
                        {
                            // The signed amount stays in BETRAG. A negative amount is also put in
                            // BetragHaben and a positive one in BetragSoll, so -50 gives
                            // BetragHaben -50. Text that is not a number throws.
                            buchung.BETRAG = Convert.ToDouble(item[ownInext].Replace("\"", ""));
                            if (buchung.BETRAG < 0)
                            {
                                buchung.BetragHaben = buchung.BETRAG;
                            }
                            else
                            {
                                buchung.BetragSoll = buchung.BETRAG;
                            }

                            // Rows with a zero amount are dropped after the sign split, so they
                            // never reach ListeBuchung.
                            if (buchung.BETRAG == 0)
                            {
                                continue;
                            }
                        }

                        // UstSoll
                        if (dictHeader.TryGetValue("USt-Konto Soll", out ownInext))
                        {
                            // A non-empty tax account is converted through the old chart,
                            // normalised through double parsing and cut at the first dot, keeping
                            // only the main account. The Haben side below works the same way.
                            stSoll = item[ownInext].Replace("\"", "");
                            if (!string.IsNullOrEmpty(stSoll))
                            {
                                // Umstellung/ Anpassung/ Korrektur der Buchungfelder
                                stSoll = kontenrahmen_Alt.Konverter_Konto_Buchungen(stSoll, faktoren.KrWechselAktiv);
								// double
								double result_Alt;
								bool result_Alt_boolean = double.TryParse(stSoll, out result_Alt);
								if (result_Alt_boolean == true)
								{
									stSoll = result_Alt.ToString();
								}

                                string[] ArraySoll = stSoll.Split('.');
                                if (ArraySoll.Length > 1)
                                {
                                    stSoll = ArraySoll[0];
                                }
                            }
                        }

                        // UstHaben
                        if (dictHeader.TryGetValue("USt-Konto Haben", out ownInext))
                        {
                            stHaben = item[ownInext].Replace("\"", "");
                            if (!string.IsNullOrEmpty(stHaben))
                            {
                                // Umstellung/ Anpassung/ Korrektur der Buchungfelder
                                stHaben = kontenrahmen_Alt.Konverter_Konto_Buchungen(stHaben, faktoren.KrWechselAktiv);
								// double
								double result_Alt;
								bool result_Alt_boolean = double.TryParse(stHaben, out result_Alt);
								if (result_Alt_boolean == true)
								{
									stHaben = result_Alt.ToString();
								}

								string[] ArrayHaben = stHaben.Split('.');
                                if (ArrayHaben.Length > 1)
                                {
                                    stHaben = ArrayHaben[0];
                                }
                            }
                        }

                        // UstSollBetrag
                        if (dictHeader.TryGetValue("USt-Betrag Soll", out ownInext))
                        {
                            stBetragSoll = item[ownInext].Replace("\"", "");
                            if (!string.IsNullOrEmpty(stBetragSoll))
                            {
                                // Tax amounts are re-formatted through double conversion, and an
                                // empty cell stays empty.
                                stBetragSoll = Convert.ToString(Convert.ToDouble(stBetragSoll));
                            }
                        }
                        // UstHabenBetrag
                        if (dictHeader.TryGetValue("USt-Betrag Haben", out ownInext))
                        {
                            stBetragHaben = item[ownInext].Replace("\"", "");
                            if (!string.IsNullOrEmpty(stBetragHaben))
                            {
                                stBetragHaben = Convert.ToString(Convert.ToDouble(stBetragHaben));
                            }
                        }

                        #region Saldovorträge-Festgelegt-Skr-3+
                        // If either side is one of the three carry-forward accounts for ledger,
                        // debtors or creditors, the key becomes "7" and the amount moves from
                        // BetragSoll and BetragHaben to BetragSaldovortrag. Every other booking
                        // gets key "4". The cases are tested in that order, and a non-integer
                        // account number throws here.
                        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach
                                || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll = 0;
                            buchung.BetragHaben = 0;
                        }
                        else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb
                                || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll = 0;
                            buchung.BetragHaben = 0;
                        }
                        else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred
                                || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll = 0;
                            buchung.BetragHaben = 0;
                        }
                        else
                        {
                            buchung.BUCHUNGSSL = "4";
                        }
                        #endregion

                        // Expertencockpit - JournalEntryItem #BOOKING#
                        // Expertencockpit - JournalEntryItem #BUCHUNGSSATZBUCHHALTUNG#
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        // The main booking is added before its tax booking, so an error while
                        // building the tax booking leaves the main one in the list. If both tax
                        // accounts are set, only the Soll one is booked.
                        if (!string.IsNullOrEmpty(stSoll))
                        {
                            Buchung_Ust_Soll(stBetragSoll, stSoll, buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                        }
                        else if (!string.IsNullOrEmpty(stHaben))
                        {
                            Buchung_Ust_Haben(stBetragHaben, stHaben, buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult gets the row count. "OK" skips the row; anything else ends
                        // the method, and the data list is not cleared.
                        if ((string)buchung.ErrorResult(ex, zeile).ToString() == "OK")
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
            data.Clear();
		}

		private void Buchung_Ust_Soll(string UstSollBetrag, string UstSollKonto,
									  Buchung buchung, Faktoren faktoren, 
									  Kontenrahmen kontenrahmen_Alt, 
									  ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			Buchung item = new Buchung(buchung);

			item.AltKonto = "0";
			item.KONTO = UstSollKonto;
			// Gegenbuchung -> das Konto der Buchung, aus der die Steuer stammt
			item.GEGENKONTO = buchung.KONTO;
			item.BETRAG = Convert.ToDouble(UstSollBetrag);

			if (string.IsNullOrEmpty(item.GEGENKONTO))
			{
                item.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            }

			item.AltGegenkonto = "0";

			// Expertencockpit - JournalEntryItem #BOOKING#
			// Expertencockpit - JournalEntryItem #BUCHUNGSSATZBUCHHALTUNG#
			thirdPartyProvidersImport.ListeBuchung.Add(item);

		}
		/// <summary>
		/// Counterpart for a Haben-side tax account. The new Buchung is posted to the tax account
		/// against the main booking's counter account, and the tax amount is negated, so 19 becomes
		/// -19. As in the Soll case, an empty counter account falls back to the clearing account.
		/// </summary>
		private void Buchung_Ust_Haben(string UstHabenBetrag, string UstHabenKonto,
									   Buchung buchung, Faktoren faktoren, 
									   Kontenrahmen kontenrahmen_Alt, 
									   ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			Buchung item = new Buchung(buchung);
			item.AltKonto = "0";
			item.AltGegenkonto = "0";

			item.KONTO = UstHabenKonto;
			item.GEGENKONTO = buchung.GEGENKONTO;
			// Called with the tax account as an integer and the AltKonto just set to "0". A
			// non-integer tax account throws into the catch of Buchungen.
			item.NEU_KontoNummernErweiternKonto(Convert.ToInt64(item.KONTO), item.AltKonto, faktoren);

			item.BETRAG = Convert.ToDouble(UstHabenBetrag) * -1;
			if (string.IsNullOrEmpty(item.GEGENKONTO))
			{
                item.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            }

			// Expertencockpit - JournalEntryItem #BOOKING#
			// Expertencockpit - JournalEntryItem #BUCHUNGSSATZBUCHHALTUNG#
			thirdPartyProvidersImport.ListeBuchung.Add(item);
		}
        #endregion
	}
}
