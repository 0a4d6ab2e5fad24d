/*
 * Turns a bookkeeping export folder into client master data and import data for the converter.
 * CanConvert decides whether a file list looks like such an export.
 * MandantenstammAusWirtschaftsjahr builds one client record from mandant.txt and fibukonto.txt,
 * then applies a saved client master if one exists. DatenEinlesen first has DatenfelderErmitteln
 * turn index.xml into column maps on the shared ThirdPartyProvidersImport object. It then hands
 * that object and the file paths it found to the reading methods in a fixed order: condensed
 * accounts, master data, postings, balance lists, fixed assets. The provider properties at the top
 * are constant flags that preset the import dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {

        #region Provider Besonderheiten
        /// <summary>
        /// Aufbereitungsart (Besondere Berechnung) des Anbieters = "BSL 4"
        /// </summary>		
        public string Aufbereitungsart
        {
            // The same fixed string is returned on every call and handed to the converter as this
            // provider's processing kind.
            get
            {
                return "BSL 4";
            }
        }

        /// <summary>
        /// Anfang Mandantenstamm:  Automatische Aufbereitung i.O + Mandantenstamm i.O  = TRUE wenn Automatische Aufbereitung nicht i.O 
        /// </summary>

        public bool Automatically { get; set; }


        /// <summary>
        /// Datenumfang Controlling und Verwaltung:  TRUE/FALSE (default = FALSE)
        /// </summary>		
        public bool Controlling_Verwaltung
        {
            // Controlling and administration data are never part of this provider's data scope.
            get { return false; }
        }


        /// <summary>
        /// Datenumfang Steuerschlüssel und Verwaltung:  TRUE/FALSE (default = FALSE)
        /// </summary>		
        public bool Steuerschluessel_Verwaltung
        {

            // Tax-key administration is likewise always off for this provider.
            get { return false; }
        }




        /// <summary>
        /// Import Allgemein - Anlagenbuchhaltung: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            // Each Enabled/Checked pair below presets one checkbox of the general import dialog:
            // Enabled decides whether the user may change it, Checked gives its initial state.
            // Fixed assets start enabled and ticked; DatenEinlesen later reads the user's final
            // choice from faktoren.Chk_Anlagenbuchhaltung.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - Anlagenbuchhaltung: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - Buchungen: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_Buchungen_Enabled
        {
            // Postings can be toggled; DatenEinlesen keeps the journal path for postings only when
            // faktoren.Chk_Buchungen is set.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - Buchungen: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - Debitoren: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_Debitoren_Enabled
        {
            // Debtor master data can be toggled; debitor.txt is read only when
            // faktoren.Chk_Debitoren is set.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - Debitoren: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - Finanzbuchhaltung: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_Finanzbuchhaltung_Enabled
        {
            // General ledger import is offered to the user.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - Finanzbuchhaltung: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - Kreditoren: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_Kreditoren_Enabled
        {
            // Creditor master data can be toggled; kreditor.txt is read only when
            // faktoren.Chk_Kreditoren is set.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - Kreditoren: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - Mandant: nicht bearbeitbar
        /// </summary>		
        public bool chk_Mandant_Enabled
        {
            // The user cannot switch the client master off, and the Checked value below is true,
            // so the client master is always part of the import.
            get { return false; }
        }

        /// <summary>
        /// Import Allgemein - Mandant: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Mandant_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - OpListen: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_OpListen_Enabled
        {
            // Open-item lists are neither offered nor preselected, and DatenEinlesen looks for no
            // open-item file.
            get { return false; }
        }

        /// <summary>
        /// Import Allgemein - OpListen: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_OpListen_Checked
        {
            get { return false; }
        }


        /// <summary>
        /// Import Allgemein - Sachkonten: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_Sachkonten_Enabled
        {
            // Ledger accounts can be toggled; the fibukonto.txt path is kept only when
            // faktoren.Chk_Sachkonten is set.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - Sachkonten: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Import Allgemein - SaldenListen: TRUE oder FALSE, je nachdem Häkchen gesetzt
        /// </summary>		
        public bool chk_SaldenListen_Enabled
        {
            // Balance lists can be toggled; all three *vz.txt paths depend on the single option
            // faktoren.Chk_Saldenlisten.
            get { return true; }
        }

        /// <summary>
        /// Import Allgemein - SaldenListen: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Spezifische Datenfeld Auswahl - Dokumente aufbereiten: TRUE oder FALSE, je nachdem ob Häkchen bereits gesetzt
        /// </summary>		
        public bool Dokumente_Aufbereiten
        {
            // Document processing is not offered for this provider.
            get { return false; }
        }

        /// <summary>
        /// Spezifische Datenfeld Auswahl - Freie Felder: TRUE oder FALSE
        /// </summary>		
        public bool FreieFelder
        {
            // Free fields are not offered for this provider.
            get { return false; }
        }


        /// <summary>
        /// Spezifische Datenfeld Auswahl - Standardkonten überspringen: TRUE oder FALSE
        /// </summary>		
        public bool skipKonten_Standard
        {
            // Standard accounts are never skipped for this provider.
            get { return false; }
        }



        /// <summary>
        /// chk_Personenkonto_Praefix_Freischalten: TRUE oder FALSE
        /// Wenn nicht definiert, wir immer der default parameanalyse.xml verwendet!
        /// </summary>		
        public bool Praefix_Freischalten
        {
            // The personal-account prefix feature stays locked, so, as the summary above says, the
            // default analysis parameters apply.
            get { return false; }
        }


        /// <summary>
        /// chk_Personenkonto_Ersetzen: TRUE oder FALSE
        /// </summary>		
        public bool Praefix_Chk_Ersetzen_Checked
        {
            // Neither prefix option (replace or prepend) is ticked, and the two Enabled properties
            // below keep both locked.
            get { return false; }
        }


        /// <summary>
        /// chk_Personenkonto_Voranstellen: TRUE oder FALSE
        /// </summary>		
        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }
        }


        /// <summary>
        /// chk_Personenkonto_Ersetzen: Enabled TRUE oder FALSE
        /// </summary>		
        public bool Praefix_Chk_Ersetzen_Enabled
        {
            // The replace option cannot be enabled in the dialog.
            get { return false; }
        }


        /// <summary>
        /// chk_Personenkonto_Voranstellen: Enabled TRUE oder FALSE
        /// </summary>		
        public bool Praefix_Chk_Voranstellen_Enabled
        {
            // The prepend option cannot be enabled in the dialog.
            get { return false; }
        }


        /// <summary>
        /// chk_Personenkonto_Voranstellen: Debitoren-Präfix = "0", kann nicht bearbeitet werden im Dialog!
        /// </summary>		
        public int Praefix_Txt_Debitoren_Value
        {
            // Debtor prefix is fixed at zero; with prefixing locked the dialog offers no way to
            // change it.
            get { return 0; }
        }


        /// <summary>
        /// chk_Personenkonto_Voranstellen: Kreditoren-Präfix = "0", kann nicht bearbeitet werden im Dialog!
        /// </summary>		
        public int Praefix_Txt_Kreditoren_Value
        {
            // Creditor prefix is fixed at zero for the same reason.
            get { return 0; }
        }


        #endregion

        /// <summary>
        /// Der Name der Klasse für die JobDatei und danach überall verwenden
        /// Name der Klasse prüfen:  JobDatei "[Provider]" und die Rückgabewert des Providers müssen identisch sein!
        /// </summary>		
        public string NameDerKlasse
        {
            // object.ToString returns the namespace-qualified type name by default. The methods
            // below take the text after the last dot, so the bare class name is what has to match
            // the job file's provider entry.
            get { return this.ToString(); }
        }


        /// <summary>
        /// Prüft ob die Strukturen für die vom Provider erfüllt sind.
        /// </summary>
        /// <param name="FremdanbieterInfos">Infos für PROVIDER kommt per Foreach Schleife rein!</param>
        /// <returns></returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {



            // Each of these marker names must occur, case-insensitively, in at least one offered
            // file name. Debtor, creditor and asset files are not required for the test.
            string chk_mandant = "mandant.txt";
            string chk_buchungen = "fibujournal.txt";
           
            string chk_sachkonten = "sachkonto.txt";
            string chk_sachkontenvz = "sachkontovz.txt";
            string chk_index = "index.xml";

            // One flag per marker, all starting false, so an empty file list returns false.
            bool b_mandant = false;
            bool b_buchungen = false;
            
            bool b_sachkonten = false;
            bool b_sachkontenvz = false;
            bool b_index = false;


            // Flags are only ever set, never reset, so the order of the files and repeated names
            // do not change the outcome.
            foreach (string f in FremdanbieterInfos)
            {

                // Only the lowercased file name is tested, not its folder or contents. Contains
                // lets prefixed names count, so "x_mandant.txt" sets b_mandant. "sachkontovz.txt"
                // does not contain "sachkonto.txt", so the two ledger markers need two separate
                // files.
                System.IO.FileInfo Datei = new System.IO.FileInfo(f);

                //Mandant
                if (Datei.Name.ToLower().Contains(chk_mandant)) b_mandant = true;

                //Buchungen
                if (Datei.Name.ToLower().Contains(chk_buchungen)) b_buchungen = true;

                //Sachkonten
                if (Datei.Name.ToLower().Contains(chk_sachkonten)) b_sachkonten = true;

                //Sachkonten
                if (Datei.Name.ToLower().Contains(chk_sachkontenvz)) b_sachkontenvz = true;

                //Index
                if (Datei.Name.ToLower().Contains(chk_index)) b_index = true;
            }


            //Wenn mandant + buchungen + sachkontenvz + sachkonten + index i.O. dann TRUE
            return (b_mandant & b_buchungen & b_sachkontenvz & b_sachkonten & b_index);
        }




        /// <summary>
        /// Prüft ob für den Provider eine passende Aufbereitungsklasse vorhanden ist.
        /// Es sollte aus Performancegründen der Name der Provider Klasse sein und nicht der Klassenname des Providers.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // The only provider name this class answers to; SetControls searches this list.
            List<string> ProviderList = new List<string> { "Fibu.Net" };
            return ProviderList;
        }




        /// <summary>
        /// Prüft ob der ausgewählte Provider zu dem Provider einer Provider Klasse passt.
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <returns></returns>
        public bool SetControls(string ProviderName)
        {
            // Starts false, so a name that is not in the list, including null, is rejected.
            bool RueckGabeWert = false;
            List<string> Provider = EmbeddedProvider();

            foreach (string Zeile in Provider)
            {
                // Plain string equality is case-sensitive: a name that differs only in letter case
                // does not match.
                if (Zeile == ProviderName)
                {
                    RueckGabeWert = true;
                    // The first match is enough; the rest of the list is not checked.
                    break;
                }
            }

            return RueckGabeWert;
        }


        /// <summary>
        /// Mandantenstamm erstellen
        /// </summary>
        /// <param name="ProviderName">Name des Providers</param>
        /// <param name="PathZeitraum">Wirtschaftsjahr Ordner</param>
        /// <param name="ErkennungArt">auto oder manuell</param>
        /// <param name="faktoren">Parameter</param>
        /// <returns></returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Parameter analysis helper, used here only for the manual structure check and its
            // error result.
            TelroVo.Toolbox.Common.Parameter.Analyse Analyse = new TelroVo.Toolbox.Common.Parameter.Analyse();

            // Every exit adds exactly one record to this list. When the record is unusable its
            // Mandantennummer is emptied, so callers can tell a failed run from a successful one.
            List<Mandantenstamm> _tmp_Mandantenstamm = new List<Mandantenstamm>();

            FileInfo fi;
            // A single record that every later step fills or corrects in turn: the manual check,
            // the mandant.txt pass, the fibukonto.txt pass and the saved-data import.
            Mandantenstamm mandantenstamm = new Mandantenstamm();




            #region Vorprüfung Struktur - Basis des Aufrufs

            #region Prüfung Struktur manuell

            // Only the exact lowercase string "manuell" triggers the manual check. Any other
            // value, including null, takes the automatic path, which assumes the structure is
            // fine.
            if (ErkennungArt == "manuell")
            {
                // This call is expected to set mandantenstamm.Result, which the branch below
                // tests.
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                //Bei Struktur automatisch, Default
                mandantenstamm.Result = true;
            }

            #endregion

            #region  auto + manuell


            // A failed structure check leads here. If the provider's error result reads "OK", the
            // record is returned at once with an empty number. Otherwise all file parsing is
            // skipped and execution goes on to the saved-data import at the end.
            if (!mandantenstamm.Result)
            {
                //Bei allen Link = NOK!
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {

                    // An empty client number marks the returned record as unusable.
                    mandantenstamm.Mandantennummer = string.Empty;
                    _tmp_Mandantenstamm.Add(mandantenstamm);

                    //Raus aus der Funktion, die Struktur i.O. aber die Struktur entspricht nicht der Basics des Providers.
                    return _tmp_Mandantenstamm;
                }
            }
            else
            {

                #region Prüfung Anzahl der Jahre - Kann MandantenstammAusWirtschaftsjahr ausgeführt werden?




                // Finds every fibukonto.txt below the fiscal-year folder, subfolders included;
                // each copy counts as one year.
                List<string> fibukontoDateiJahre = new List<string>();

                fibukontoDateiJahre = Directory.EnumerateFiles(PathZeitraum, "fibukonto.txt".ToLower(),
                    SearchOption.AllDirectories).ToList(); //Alle Dateien holen csv .xml - txt


                //Exception beim Stammdatenimport

                if (fibukontoDateiJahre.Count > 1)
                {

                    // Error_AnzahlJahre_Result is given the number of copies found and the bare
                    // class name.
                    var error = mandantenstamm.Error_AnzahlJahre_Result(fibukontoDateiJahre.Count, NameDerKlasse.Split('.').Last()).ToString();


                    fibukontoDateiJahre.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    // More than one copy always ends here with Result false and an empty number,
                    // whatever the error call returned. Zero or one copy passes this check.
                    mandantenstamm.Result = false;
                    _tmp_Mandantenstamm.Add(mandantenstamm);


                    //Raus aus der Funktion,die Anzahl der Jahre entspricht nicht dem Wert.
                    return _tmp_Mandantenstamm;
                }

                #endregion

                #endregion





                #region Struktur ist entsprechend - ALLE nachfolgenden Daten ermitteln - mandant.txt 



                List<string> mandantDatei = new List<string>();
                List<string> mandantDateiWithFullPath = new List<string>();


                #region Import Mandant.txt
                try
                {


                    // Every mandant.txt below the folder is read, in enumeration order.
                    mandantDateiWithFullPath = Directory.EnumerateFiles(PathZeitraum, "mandant.txt".ToLower(),
                   SearchOption.AllDirectories).ToList(); //Alle Dateien holen csv .xml - txt

                    // All files and all rows write into the same record, so the last row that
                    // parses fully supplies the values.
                    for (int i = 0; i < mandantDateiWithFullPath.Count; i++)
                    {

                        // The folder of this file later becomes PathOriginalFibu.
                        fi = new FileInfo(mandantDateiWithFullPath[i]); //Nur die Dateien aus den Ordnern der Liste


                        // Achtung es gibt mehr Datensätze, als Programm kennt!
                        mandantDatei = File.ReadAllLines(fi.FullName, encoding).ToList(); //ALLES ==> .ToList();


                        #region Daten Aufbereitung

                        for (int j = 0; j < mandantDatei.Count; j++) //DataTable füllen + Daten aufbereiten
                        {
                            // Only truly empty lines are skipped; a line holding just spaces still
                            // goes through the parser.
                            if (!(mandantDatei[j].Length > 0)) continue; //Übergang wenn es Leerzeile ist

                            // Fields are split on every semicolon with no handling of quotes, so a
                            // semicolon inside a quoted value shifts all later columns.
                            string[] Datenzeile = mandantDatei[j].Split(';');


                            // A row with fewer than 18 fields, or with a date shorter than ten
                            // characters, throws inside this block. The catch ignores the row, and
                            // fields assigned before the failure keep their new values.
                            try //MUSS bleiben wg Fehler bei csv
                            {
                                // Quote characters are removed from every field. Columns 1 and 15
                                // are not read.
                                mandantenstamm.Mandantennummer = Datenzeile[0].Replace("\"", ""); //Ganze Zahl!
                                mandantenstamm.Kurzbezeichnung = Datenzeile[2].Replace("\"", "");
                                mandantenstamm.Name1 = Datenzeile[3].Replace("\"", "");
                                mandantenstamm.Name2 = Datenzeile[4].Replace("\"", "");
                                mandantenstamm.Name3 = Datenzeile[5].Replace("\"", "");
                                mandantenstamm.Strasse = Datenzeile[6].Replace("\"", "");
                                mandantenstamm.EuLand = Datenzeile[7].Replace("\"", "");
                                mandantenstamm.Plz = Datenzeile[8].Replace("\"", "");
                                mandantenstamm.Ort = Datenzeile[9].Replace("\"", "");
                                mandantenstamm.Telefon1 = Datenzeile[10].Replace("\"", "");
                                mandantenstamm.UstID = Datenzeile[11].Replace("\"", "");
                                mandantenstamm.Hauswaehrung = Datenzeile[12].Replace("\"", ""); //3 Stellen ISO
                                mandantenstamm.SteuerNummer = Datenzeile[13].Replace("\"", ""); //Mandanten lt. csv-Datei

                                // Only the text of column 14 is searched, case-sensitively. If it
                                // contains neither "monatlich" nor "quartal",
                                // VersteuerungsZeitraum keeps its previous value.
                                string _vztext = Datenzeile[14].Replace("\"", "");

                                if (_vztext.Contains("monatlich"))
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "monatlich";
                                }
                                else if (_vztext.Contains("quartal"))
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "quartal";
                                }

                                // Dates are cut by position, assuming DD.MM.YYYY: characters 0-1
                                // give the day, 3-4 the month and 6-9 the year. The separators
                                // themselves are never checked.
                                mandantenstamm.WjBeginn = Datenzeile[16].Replace("\"", "");
                                mandantenstamm.WjBeginnTag = mandantenstamm.WjBeginn.Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = mandantenstamm.WjBeginn.Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = mandantenstamm.WjBeginn.Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr; //Jahr = Beginn des Wirtschaftsjahres

                                // The end of the fiscal year is cut with the same layout.
                                mandantenstamm.WjEnde = Datenzeile[17].Replace("\"", "");
                                mandantenstamm.WjEndeTag = mandantenstamm.WjEnde.Substring(0, 2);
                                mandantenstamm.WjEndeMonat = mandantenstamm.WjEnde.Substring(3, 2);
                                mandantenstamm.WjEndeJahr = mandantenstamm.WjEnde.Substring(6, 4);

                                // The folder of the mandant.txt that supplied this row is stored
                                // as the original bookkeeping path.
                                mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                // Stores the bare class name, the text after the last dot of
                                // NameDerKlasse.
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            }
                            catch (Exception)
                            {
                            }
                        }


                        #endregion

                    }

                }
                catch (Exception fehlermeldung)
                {
                    // Failures while finding or reading the files land here. The user sees the
                    // message, and the record is replaced by an empty one, so the fibukonto.txt
                    // pass below works on a blank record.
                    MessageBox.Show(fehlermeldung.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    mandantenstamm = new Mandantenstamm(); //Datenlöschung wichtig!
                }




                #endregion

                #endregion




                #region Struktur ist entsprechend - mandant.txt korrekt eingelesen - jetzt fibukonto.txt einlesen


                // Second pass: key accounts of the chart of accounts and the lengths of personal
                // account numbers, both taken from fibukonto.txt. Any exception in this block
                // returns the record with an empty number and Result false, as a failed check does.
                try
                {

                    List<string> fibukontoDatei = new List<string>();
                    List<string> fibukontoDateiWithFullPath = new List<string>();
                    // IndexOhneAnhang collects the number lengths of debtors and creditors
                    // together; the two lists below keep each side apart.
                    List<int> IndexOhneAnhang = new List<int>();
                    List<int> lengthPersonenkontoD = new List<int>();
                    List<int> lengthPersonenkontoK = new List<int>();


                    // Same search as the year count above. Because that check already returned for
                    // more than one file, at most one file is found here.
                    fibukontoDateiWithFullPath = Directory.EnumerateFiles(PathZeitraum, "fibukonto.txt".ToLower(),
                        SearchOption.AllDirectories).ToList(); //Alle Dateien holen csv .xml - txt


                    // With no fibukonto.txt, the key accounts stay unset and Personen_Laengen is
                    // still called, with three empty lists.
                    if (fibukontoDateiWithFullPath.Count > 0)
                    {



                        // Column layout used below: 0 is the account number, 1 the account kind, 2
                        // the account name.
                        int index_konto = 0; //Col 0 in Datei fibukonto.txt
                        int index_sachkonto = 2; //Col 2 in Datei fibukonto.txt

                        // Each stays empty when no matching account is found and is passed to
                        // SkrParameter that way.
                        string konto_bank = string.Empty;
                        string konto_debitoren = string.Empty;
                        string konto_kasse = string.Empty;
                        string konto_sammelhome = string.Empty;
                        string konto_sammelhomevk = string.Empty;
                        string konto_saldenvortraege_sachkonten = string.Empty;
                        string konto_kreditoren = string.Empty;


                        #region Schleife Sachkonten
                        // Only the first file of the list is read, which given the check above is
                        // the only one.
                        fibukontoDatei = File.ReadAllLines(fibukontoDateiWithFullPath.ElementAt(0), encoding).ToList(); //OK

                        // The seven loops below share one pattern. Each finds the first row whose
                        // kind is "sachkonto" (any case) and whose name starts with a given
                        // lowercase prefix, takes that row's number and stops.
                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            // Column 1 holds the account kind once quotes are removed. A line with
                            // fewer than two fields throws here, which fails the detection
                            // through the catch at the end of the block.
                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {
                                //Banken
                                string banken = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The prefix is matched case-insensitively, and only the first
                                // bank account in file order is used.
                                if (banken.ToLower().StartsWith("bank"))
                                {
                                    konto_bank = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    // Converting to Int64 and back removes leading zeros, so
                                    // "01200" becomes "1200". A number that is not numeric throws
                                    // and, through the outer catch, fails the detection.
                                    konto_bank = Convert.ToString(Convert.ToInt64(konto_bank));
                                    break;
                                }
                            }

                            continue;
                        }

                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {
                                //Forderungen aus ... - Kundenaltbuchhaltung - Sammelkonto
                                string kontoalt = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The first account whose name starts with "forderungen aus"
                                // becomes the debtor collective account.
                                if (kontoalt.ToLower().StartsWith("forderungen aus"))
                                {
                                    konto_debitoren = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    // Leading zeros are removed in the same way as for the bank
                                    // account.
                                    konto_debitoren = Convert.ToString(Convert.ToInt64(konto_debitoren));
                                    break;
                                }
                            }

                            continue;
                        }

                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {
                                //Geldtransitkonto - Kassenabrechnung Monatlich
                                string kontoalt = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The first account whose name starts with "geldtransit" fills
                                // konto_sammelhome.
                                if (kontoalt.ToLower().StartsWith("geldtransit"))
                                {
                                    konto_sammelhome = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    konto_sammelhome = Convert.ToString(Convert.ToInt64(konto_sammelhome));
                                    break;
                                }
                            }

                            continue;
                        }
                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {
                                //Kasse
                                string kasse = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The first account whose name starts with "kasse" becomes the
                                // cash account.
                                if (kasse.ToLower().StartsWith("kasse"))
                                {
                                    konto_kasse = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    konto_kasse = Convert.ToString(Convert.ToInt64(konto_kasse));
                                    break;
                                }
                            }

                            continue;
                        }

                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {

                                //EDV
                                string kontoalt = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The first account whose name starts with "edv" fills
                                // konto_sammelhomevk.
                                if (kontoalt.ToLower().StartsWith("edv"))
                                {
                                    konto_sammelhomevk = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    konto_sammelhomevk = Convert.ToString(Convert.ToInt64(konto_sammelhomevk));
                                    break;
                                }
                            }

                            continue;
                        }
                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {

                                //Saldenvorträge
                                string kontoalt = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The whole prefix, comma and space included, must match, and the
                                // umlaut must match exactly after ToLower.
                                if (kontoalt.ToLower().StartsWith("saldenvorträge, sachkonten"))
                                {
                                    konto_saldenvortraege_sachkonten = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    konto_saldenvortraege_sachkonten = Convert.ToString(Convert.ToInt64(konto_saldenvortraege_sachkonten));
                                    break;
                                }
                            }

                            continue;
                        }

                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Sachkonten
                            if (Datenzeile.ToLower().Equals("sachkonto"))
                            {

                                //Verbindlichkeiten - Kreditorenaltbuchhaltung - Sammelkonto
                                string kontoalt = fibukontoDatei[i].Split(';').ElementAt(index_sachkonto).Replace("\"", string.Empty);

                                // The first account whose name starts with "verbindlichkeiten aus"
                                // becomes the creditor collective account.
                                if (kontoalt.ToLower().StartsWith("verbindlichkeiten aus"))
                                {
                                    konto_kreditoren = fibukontoDatei[i].Split(';').ElementAt(index_konto).Replace("\"", string.Empty);
                                    konto_kreditoren = Convert.ToString(Convert.ToInt64(konto_kreditoren));
                                    break;
                                }
                            }

                            continue;
                        }



                        #endregion

                        //Prüfung Skr

                        mandantenstamm.SkrParameter(mandantenstamm, konto_bank, konto_debitoren, konto_sammelhome, konto_kasse, konto_sammelhomevk,
                            konto_saldenvortraege_sachkonten, konto_kreditoren);





                        #region Schleife Personenkonten

                        // Once SkrParameter has the seven key accounts, a separate pass over the
                        // same lines collects the lengths of personal account numbers.
                        for (int i = 0; i < fibukontoDatei.Count; i++)
                        {

                            // The kind column picks the list: "debitor" or "kreditor", in any
                            // case. All other kinds are ignored.
                            string Datenzeile = fibukontoDatei[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            //Debitoren
                            if (Datenzeile.ToLower().Equals("debitor"))
                            {
                                //Debitorennummer
                                string nummer = fibukontoDatei[i].Split(';').ElementAt(0).Replace("\"", string.Empty);

                                // A number that parses as a double is rewritten without leading
                                // zeros, so "0010001" counts as length 5, not 7. A number that
                                // does not parse keeps its raw length. Parsing follows the current
                                // culture.
                                double testNumber;
                                if (Double.TryParse(nummer, out testNumber))
                                {
                                    nummer = testNumber.ToString();
                                }

                                // One entry per row, duplicates included, so Personen_Laengen sees
                                // how often each length occurs.
                                IndexOhneAnhang.Add(nummer.Length);
                                lengthPersonenkontoD.Add(nummer.Length);

                            }
                            else if (Datenzeile.ToLower().Equals("kreditor"))
                            {
                                //Kreditorennummer
                                string nummer = fibukontoDatei[i].Split(';').ElementAt(0).Replace("\"", string.Empty);

                                // Creditor numbers are normalised the same way as debtor numbers.
                                double testNumber;
                                if (Double.TryParse(nummer, out testNumber))
                                {
                                    nummer = testNumber.ToString();
                                }

                                // Creditor lengths go into the combined list as well as the
                                // creditor list.
                                IndexOhneAnhang.Add(nummer.Length);
                                lengthPersonenkontoK.Add(nummer.Length);

                            }


                            continue;



                        }




                        #endregion



                    }



                    #region Pruefung Länge Personenkonten

                    // This call receives the record, the debtor lengths, the creditor lengths and
                    // the combined lengths.
                    mandantenstamm.Personen_Laengen(mandantenstamm, lengthPersonenkontoD, lengthPersonenkontoK, IndexOhneAnhang);




                    #endregion





                    //ErrorResult - Toolbox
                    if(!mandantenstamm.Result)
                    {
                        // If Result is false after the checks above, the record is returned with
                        // an empty number, and the saved-data import below is skipped.
                        mandantenstamm.Mandantennummer = string.Empty;
                        _tmp_Mandantenstamm.Add(mandantenstamm);

                        //Raus aus der Funktion, wenn fibukonto.txt nicht den Vorgaben des Providers entspricht.
                        return _tmp_Mandantenstamm;
                    }



                    // The length counts as determined whenever LaengePersonenkonten was left
                    // non-empty by the steps above.
                    if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                    {
                        mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }


                    // The working lists are emptied before they go out of scope.
                    lengthPersonenkontoD.Clear();
                    lengthPersonenkontoK.Clear();
                    IndexOhneAnhang.Clear();
                    fibukontoDateiWithFullPath.Clear();
                    fibukontoDatei.Clear();


                }
                catch (Exception)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    _tmp_Mandantenstamm.Add(mandantenstamm);
                    return _tmp_Mandantenstamm;
                }


                #endregion
            }



            #endregion





            #region Import Mandant2 - gespeicherter Mandantenstamm

            // Looks for a saved client master anywhere below the folder. This is reached after a
            // successful parse and after a failed structure check whose error result is not "OK".
            List<string> dtb_mandant2_Datei_ = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv",
                SearchOption.AllDirectories).ToList();

            if (dtb_mandant2_Datei_.Count > 0)
            {
                // Called after all parsing, with every match found, so it works on the record as
                // the parsing steps left it.
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, dtb_mandant2_Datei_);
            }


            #endregion



            // The record is returned here in every state not handled by an early return.
            _tmp_Mandantenstamm.Add(mandantenstamm);
            return _tmp_Mandantenstamm;
        }


        #region DatenEinlesen
        /// <summary>
        /// Alle Funktionen pro Datenfeld
        /// </summary>
        /// <param name="thirdPartyProvidersImport">Provider Datenfelder</param>
        /// <param name="faktoren">Klasse Faktoren</param>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            // A new dictionary on every run, so comparison entries from an earlier import are
            // dropped.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>(); //Initialisieren


            #region Datenfelder-Dateipfad prüfen
            FileInfo fi;


            // Each path stays empty unless a matching file is found and its import option is on.
            // The reading steps below run only for paths that are not empty.
            String Pfad_Buchungen_txt = string.Empty; //ALLE path
            String Pfad_Debitor_txt = string.Empty;
            String Pfad_Kreditor_txt = string.Empty;
            String Pfad_Fibujournal_txt = string.Empty;
            String Pfad_Sachkonto_txt = string.Empty;
            String Pfad_Sachkontovz_txt = string.Empty;
            String Pfad_Debitorvz_txt = string.Empty;
            String Pfad_Kreditorvz_txt = string.Empty;
            string Pfad_Inventar = string.Empty;


            // Every .txt below the import folder is sorted by its lowercased name. If the same
            // name occurs twice, the path enumerated last is kept.
            foreach (string datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories)) //Alle Dateien holen csv .xml - txt
                {
                    fi = new FileInfo(datei); //Nur die Dateien aus den Ordnern der Liste
                   string tmpName = fi.Name.ToLower();
                // The ledger master file is matched exactly; the other names use Contains, so
                // prefixed file names also match.
                if (tmpName.Equals("fibukonto.txt"))
                {

                    if (faktoren.Chk_Sachkonten) //In den Parametern einstellbar.
                    {
                        Pfad_Sachkonto_txt = fi.FullName;
                    }


                }
                else if (tmpName.Contains("debitor.txt")) //Debitor
                {
                    // "debitorvz.txt" does not contain "debitor.txt" (nor the creditor
                    // equivalent), so balance-list files never reach the master-data branches.
                    if (faktoren.Chk_Debitoren) //In den Parametern einstellbar.
                    {
                        Pfad_Debitor_txt = fi.FullName;
                    }

                }
                else if (tmpName.Contains("kreditor.txt")) //Kreditor
                {
                    if (faktoren.Chk_Kreditoren) //In den Parametern einstellbar.
                    {
                        Pfad_Kreditor_txt = fi.FullName;
                    }

                }
                else if (tmpName.Contains("fibujournal.txt")) //Fibujournal
                {
                    // The journal path is kept whatever the options say, because
                    // Verdichtungskonten is called with it below.
                    Pfad_Fibujournal_txt = fi.FullName; //Ist immer benötigt 

                    if (faktoren.Chk_Buchungen) //In den Parametern einstellbar.
                    {
                        Pfad_Buchungen_txt = fi.FullName;
                    }


                }
                else if (tmpName.Contains("sachkontovz.txt")) //SaldenSachkontenliste
                {
                    // All three balance lists are gated by the one Chk_Saldenlisten option.
                    if (faktoren.Chk_Saldenlisten) //In den Parametern einstellbar.
                    {
                        Pfad_Sachkontovz_txt = fi.FullName;
                    }
                }
                else if (tmpName.Contains("debitorvz.txt")) //SaldenDebitorenliste
                {
                    if (faktoren.Chk_Saldenlisten) //In den Parametern einstellbar.
                    {
                        Pfad_Debitorvz_txt = fi.FullName;
                    }

                }
                else if (tmpName.Contains("kreditorvz.txt")) //SaldenKreditorenliste
                {
                    if (faktoren.Chk_Saldenlisten) //In den Parametern einstellbar.
                    {
                        Pfad_Kreditorvz_txt = fi.FullName;
                    }


                }
                else if (tmpName.Contains("inventar.txt"))
                {
                    // The asset register is kept only when fixed-asset import is switched on.
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        Pfad_Inventar = fi.FullName;
                    }
                }
              }
            #endregion
            #region Struktur Index ermitteln
            // Rebuilds the column-name maps from index.xml before any reader runs, so the maps on
            // thirdPartyProvidersImport describe the current export when the readers receive it.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (indexFehlerhaft)
            {
                return;
            }



            #endregion
            #region Datenfelder aus den gefundenen *.txt einlesen

            #region Verdichtungskonten



            // Verdichtungskonten runs first, whenever a journal exists, whether or not postings
            // were chosen.
            if (!string.IsNullOrEmpty(Pfad_Fibujournal_txt))
            {

                //Verdichtungskonten

                Verdichtungskonten(Pfad_Fibujournal_txt, faktoren, kontenrahmen_Alt);


            }
            #endregion

            #region Datenfelder füllen - Stamm
            // Master data comes next: ledger accounts, debtors, creditors, each only if its file
            // path was kept.
            if (!string.IsNullOrEmpty(Pfad_Sachkonto_txt)) //Sachkonto
            {
                //Direkt mit den Daten füllen


                StammSachkonten(
                    Pfad_Sachkonto_txt, faktoren, kontenrahmen_Alt,
                    thirdPartyProvidersImport
            );


            }

            // Debtor master data is read only when debitor.txt was found and Chk_Debitoren is set.
            if (!string.IsNullOrEmpty(Pfad_Debitor_txt)) //Debitor
            {
                //Direkt mit den Daten füllen

                StammDebitoren(
                    Pfad_Debitor_txt, faktoren, kontenrahmen_Alt,
                    thirdPartyProvidersImport

                    );


            }

            // Creditor master data is read only when kreditor.txt was found and Chk_Kreditoren is
            // set.
            if (!string.IsNullOrEmpty(Pfad_Kreditor_txt)) //Kreditor
            {
                //Direkt mit den Daten füllen


                StammKreditoren(
                    Pfad_Kreditor_txt, faktoren, kontenrahmen_Alt,
                    thirdPartyProvidersImport);

            }
            #endregion

            #region Datenfelder füllen - Buchungssatz
            // 0 = classic
            // 1 = summiert nach Saldenliste
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // In mode 0, postings come from the journal, but only if Chk_Buchungen kept its
                // path.
                if (!string.IsNullOrEmpty(Pfad_Buchungen_txt)) //Buchungen
                {
                    //Direkt mit den Daten füllen
                    Buchungen(Pfad_Buchungen_txt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // In mode 1, postings are built from the balance lists instead. Any other mode
                // value produces no postings at all.
                if (!string.IsNullOrEmpty(Pfad_Sachkontovz_txt))
                {
                    //Direkt mit den Daten füllen

                    Buchungen_SaldenlisteSachkonten
                        (
                        Pfad_Sachkontovz_txt, faktoren, kontenrahmen_Alt,
                        thirdPartyProvidersImport);

                }

                if (!string.IsNullOrEmpty(Pfad_Debitorvz_txt))
                {
                    //Direkt mit den Daten füllen


                    Buchungen_SaldenlisteDebitoren(
                        Pfad_Debitorvz_txt, faktoren, kontenrahmen_Alt,
                        thirdPartyProvidersImport);

                }

                // Creditor balance postings are built only when kreditorvz.txt was found.
                if (!string.IsNullOrEmpty(Pfad_Kreditorvz_txt))
                {
                    //Direkt mit den Daten füllen


                    Buchungen_SaldenlisteKreditoren(
                        Pfad_Kreditorvz_txt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                }
            }
            #endregion

            #region Datenfelder füllen - SaldenListe

            // The ledger balance list is read in both modes. If it is missing the user is told,
            // but the remaining steps still run.
            if (!string.IsNullOrEmpty(Pfad_Sachkontovz_txt)) //SaldenlisteSachkonten
            {
                //Direkt mit den Daten füllen


                SaldenlisteSachkonten(
                    Pfad_Sachkontovz_txt, faktoren, kontenrahmen_Alt
                    , thirdPartyProvidersImport);

            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }


            if (!string.IsNullOrEmpty(Pfad_Debitorvz_txt)) //SaldenlisteDebitoren
            {
                //Direkt mit den Daten füllen


                SaldenlisteDebitoren(
                    Pfad_Debitorvz_txt, faktoren, kontenrahmen_Alt
                    , thirdPartyProvidersImport);
            }

            // The creditor balance list is read only when its file was found.
            if (!string.IsNullOrEmpty(Pfad_Kreditorvz_txt)) //SaldenlisteKreditoren
            {
                //Direkt mit den Daten füllen


                SaldenlisteKreditoren(
                    Pfad_Kreditorvz_txt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Datenfelder füllen - Anlgagenbuchhaltung

            // The asset register is read once, and the same list of lines is passed to all five
            // asset readers below, in order.
            if (!string.IsNullOrEmpty(Pfad_Inventar)) //in Parameter = chk_Anlagenbuchhaltung
            {
                List<string> file_Inventar = new List<string>();
                // The file is read with the encoding shared by this class, the same one used for
                // mandant.txt and fibukonto.txt.
                file_Inventar = File.ReadAllLines(Pfad_Inventar, encoding).ToList();

                //ok, ok_afa
                AnlagenbuchhaltungStamm(file_Inventar, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                // Depreciation movements are read from the same lines as the asset master data.
                AnlagenbuchhaltungBewegungAfa(file_Inventar, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                //ok, ok_zugang
                AnlagenbuchhaltungBewegungZugang(file_Inventar, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                //ok, ok_abgang
                AnlagenbuchhaltungBewegungAbgang(file_Inventar, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                //ok, ok_bewsumme
                AnlagenbuchhaltungBewegungSumme(file_Inventar, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);



                // The lines are released once all five readers are done.
                file_Inventar.Clear();

            }

            #endregion


            #endregion





        }


        // Set when index.xml is missing or cannot be read; DatenEinlesen then stops before reading any file.
        private bool indexFehlerhaft;

        /// <summary>
        /// Builds, for each export file, a map from column name to zero-based column position,
        /// taken from the index.xml that sits next to the journal.
        /// </summary>
        private void DatenfelderErmitteln(
             ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
            {
            indexFehlerhaft = false;


            #region Dictionaries für Methodenaufruf


            // All seven maps are recreated first, so they are empty rather than stale when
            // index.xml is missing or cannot be read.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren = new Dictionary<string, int>();



            #endregion


            #region  Datenfelder aus index.xml

            string xmlname = "index.xml"; 

            List<string> fibujournalDatei = new List<string>();
                // Only the first journal found determines where index.xml is looked for.
                fibujournalDatei = Directory.EnumerateFiles(faktoren.Path_Import, "fibujournal.txt".ToLower(),
                    SearchOption.AllDirectories).ToList(); //Alle Dateien holen csv .xml - txt

                // With no journal file at all, nothing is reported and every map stays empty.
                if (fibujournalDatei.Count > 0)
                {
                    #region XML einlesen

                    // A DirectoryInfo built from the file path, followed by Parent, gives the
                    // folder that contains the journal.
                    DirectoryInfo di = new DirectoryInfo(fibujournalDatei.First());
                    di = di.Parent; //Parent Ebene im Verzeichnisbaum

                    // index.xml must sit directly in that folder; it is not searched for anywhere
                    // else.
                    if (File.Exists(di.FullName + @"\" + xmlname))
                    {
                        XmlDocument DocIndex = new XmlDocument();
                        // With a null resolver, Load does not fetch external DTDs or entities.
                        DocIndex.XmlResolver = null;

                    try
                    {
                            DocIndex.Load(di.FullName + @"\" + xmlname);


                            // Selects every Table element below any Media element, at any depth;
                            // each Table describes one export file.
                            foreach (XmlNode Table in DocIndex.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL text is lowercased and tested by substring, so a prefixed
                            // URL still matches. A Table without a URL element throws to the outer
                            // catch, which ends the whole scan.
                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                "fibukonto.txt"))
                            {
                                // The columns are listed as the children of VariableLength, in
                                // file order.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");

                                try
                                {
                                    // Positions are counted here because the index carries no
                                    // field number: children named A, B, C map to 0, 1, 2.
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();
                                        try
                                        {


                                            // A child without a Name element throws; it is skipped
                                            // and does not advance the index, so later columns
                                            // shift down by one.
                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;

                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // A column name that is already in the map throws. The
                                        // catch below then drops this table's remaining columns,
                                        // but the scan carries on with the other tables.
                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(Felder_Obj.Feld, index);
                                        index = index + 1;
                                    }


                                }
                                catch (Exception)
                                {
                                    // Also reached when VariableLength is missing, which leaves
                                    // this map without entries from this table.
                                    continue;
                                }
                            }

                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                            "debitor.txt"))
                            {
                                // Same scheme for the debtor master file, filling Dict_Debitoren.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();
                                        try
                                        {

                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Debitoren.Add(Felder_Obj.Feld, index);
                                        index = index + 1;



                                    }


                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                            "kreditor.txt"))
                            {
                                // Same scheme for the creditor master file, filling
                                // Dict_Kreditoren.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();

                                        try
                                        {

                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Kreditoren.Add(Felder_Obj.Feld, index);
                                        index = index + 1;


                                    }


                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }



                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                            "fibujournal.txt"))
                            {
                                // The journal's columns fill Dict_Buchungen, the map used for
                                // postings.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();

                                        try
                                        {

                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Buchungen.Add(Felder_Obj.Feld, index);
                                        index = index + 1;


                                    }


                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                            "sachkontovz.txt"))
                            {
                                // The ledger balance list fills Dict_Saldenliste_Sachkonten.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");


                                try
                                {
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();

                                        try
                                        {

                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(Felder_Obj.Feld, index);
                                        index = index + 1;


                                    }


                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                            "debitorvz.txt"))
                            {
                                // The debtor balance list fills Dict_Saldenliste_Debitoren;
                                // "debitorvz.txt" does not contain "debitor.txt", so the two
                                // debtor maps stay separate.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");



                                try
                                {
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();

                                        try
                                        {

                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Add(Felder_Obj.Feld, index);
                                        index = index + 1;


                                    }


                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }



                            if ((Table.SelectSingleNode("URL").InnerText != null ? Table.SelectSingleNode("URL").InnerText.ToLower() : "").Contains(
                                            "kreditorvz.txt"))
                            {
                                // The creditor balance list fills Dict_Saldenliste_Kreditoren.
                                XmlNode VariableLength = Table.SelectSingleNode("VariableLength");



                                try
                                {
                                    int index = 0; //Da Feldlänge-Schlüssel nicht vorhanden
                                    foreach (XmlNode Felder in VariableLength.ChildNodes)
                                    {
                                        Datenfeld Felder_Obj = new Datenfeld();

                                        try
                                        {

                                            Felder_Obj.Feld = Felder.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Add(Felder_Obj.Feld, index);
                                        index = index + 1;


                                    }


                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                        }
                    }

                    catch (Exception faulure)
                        {
                            // A load or scan failure shows this message, and DatenEinlesen stops
                            // the conversion.
                            indexFehlerhaft = true;
                            MessageBox.Show(faulure.Message + System.Environment.NewLine + System.Environment.NewLine +
                                "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine +
                                "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }

                        #endregion

                    }
                    else
                    {

                        //Meldung Xml fehlt

                        indexFehlerhaft = true;
                        MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }

                    // The found journal paths are released before the method returns.
                    fibujournalDatei.Clear();

                    #endregion

            }
        }
        #endregion






    }
}
