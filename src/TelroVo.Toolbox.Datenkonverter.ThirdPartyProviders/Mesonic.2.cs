/*
 * Reads a provider's semicolon-separated text exports and fills a ThirdPartyProvidersImport with
 * general-ledger, debtor and creditor master data, balances and bookings. CanConvert accepts a set
 * of files by their names. MandantenstammAusWirtschaftsjahr reads the balance list once to find
 * key account numbers for the client master. DatenEinlesen then picks the balance list and the
 * account sheet under faktoren.Path_Import. It runs Sachkontenstamm first, then either Buchungen
 * or Buchungen_Saldenliste, chosen by Aufbereitung_Buchungssatz. All three readers skip the header
 * row and count data rows for ErrorResult. Its answer decides whether a failing row is skipped or
 * the whole read stops.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;

using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    class Mesonic : IThirdPartyProvider
    {

        #region [----- Pflichtfelder -----]

        /// <summary>
        /// Constant label that this provider reports as its kind of preparation; it never changes.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        /// <summary>
        /// Auto-properties that callers may set; nothing in this class reads Automatically or
        /// Buchungskreisverwaltung.
        /// </summary>
        public bool Automatically
        {
            get;
            set;
        }
        public bool Buchungskreisverwaltung
        {
            get;
            set;
        }
        /// <summary>
        /// Controlling and tax-key handling are reported as not supported by returning constant
        /// false.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }
        /// <summary>
        /// Each chk_ pair reports a fixed Enabled and Checked state; for example, chk_Mandant is
        /// checked but not enabled, and chk_OpListen is neither.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }
        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }
        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }
        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }
        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }
        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }
        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }
        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }
        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }
        public bool chk_Mandant_Checked
        {
            get { return true; }
        }
        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }
        public bool chk_OpListen_Checked
        {
            get { return false; }
        }
        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }
        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }
        public bool chk_SaldenListen_Enabled
        {
            get { return true; }
        }
        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }


        /// <summary>
        /// Fixed flags: no document preparation, free fields are used, and standard accounts are
        /// skipped.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }
        public bool FreieFelder
        {
            get { return true; }
        }


        public bool skipKonten_Standard
        {
            get { return true; }
        }


        /// <summary>
        /// Prefix handling is switched off entirely: every prefix flag is false and both prefix
        /// values are 0.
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
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }
        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }

        #endregion

        /// <summary>
        /// Initialised to true but writable, unlike the constant flags above.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        } = true;

        /// <summary>
        /// Code page 1252 by default; every file read in this class (ReadAllLines and PrepareData)
        /// uses this property, so changing it changes how all inputs are decoded.
        /// </summary>
        public Encoding encoding
        {
            get;
            set;
        } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Object.ToString returns the full type name, so callers split on '.' and take the last
        /// segment to get "Mesonic".
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }   

        /// <summary>
        /// Returns true only when the file list has names containing "journal", "kontoblatt" and
        /// "saldenliste" (case ignored through ToLower) and no name containing "index.xml". For
        /// example, Journal.txt, Kontoblatt.txt and Saldenliste.txt give true; adding index.xml
        /// turns it false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string nameJournal = "journal";
            string nameKontoblatt = "kontoblatt";
            string nameSaldenliste = "saldenliste";
            string nameIndex = "index.xml";

            // Each flag records whether any file name matched its pattern; the order of files does
            // not matter.
            bool SEITE1_check = false;
            bool SEITE2_check = false;
            bool BSATZ_Check = false;
            bool IndexCheck_FALSE = false;
            foreach (var provider in FremdanbieterInfos)
            {
                // Only the file name part is tested, so directory names containing the patterns do
                // not count.
                FileInfo _fi = new FileInfo(provider);
                if (_fi.Name.ToLower().Contains(nameJournal)) SEITE1_check = true;
                if (_fi.Name.ToLower().Contains(nameKontoblatt)) SEITE2_check = true;
                if (_fi.Name.ToLower().Contains(nameSaldenliste)) BSATZ_Check = true;
                if (_fi.Name.ToLower().Contains(nameIndex)) IndexCheck_FALSE = true;
            }
            return (SEITE1_check && SEITE2_check && BSATZ_Check && !IndexCheck_FALSE);
        }

        /// <summary>
        /// Gibt eine Liste aller Provider Namen zurück welche Intern(Embedded) aufbereitet werden können!
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A new one-element list is built on each call, so callers may change it freely.
            var EmbeddedProvider = new List<string>
				                       {
					                       "Mesonic"
				                       };
            return EmbeddedProvider;
        }


        /// <summary>
        /// True only when ProviderName equals "Mesonic" exactly; the comparison is ordinal and
        /// case-sensitive, so "mesonic" gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var result = false;
            foreach (var provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }


        /// <summary>
        /// Builds exactly one Mandantenstamm for the folder PathZeitraum and returns it in a list.
        /// A manual recognition check may fail first; otherwise the single balance list supplies
        /// seven account numbers for SkrParameter. The provider name, personal-account length and
        /// any saved client master file (dtb_mandant2.csv) are then added.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var analyse = new Analyse();

            var Liste_Mandantenstamm = new List<Mandantenstamm>();
            var Neuer_Mandantenstamm = new Mandantenstamm();

            // Only "manuell" runs the file-to-account check that sets Result; any other value
            // treats recognition as passed.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Neuer_Mandantenstamm);
            }
            else Neuer_Mandantenstamm.Result = true;
            if (Neuer_Mandantenstamm.Result)  /* ----- Prüfung ob die erkannten Dateien den einzelnen Konten(Debitoren, Kreditoren usw.) zugeordnet werden konnten ----- */
            {
                // Used as field indices within a split row: index 0 holds the account number,
                // index 1 holds the account label.
                const int Flag_ZeileStart = 0;
                const int Flag_SpalteStart = 1;

                List<string> list_files = new List<string>();
                // ".txt".ToLower() is just ".txt", so the pattern is "saldenliste*.txt", searched
                // in all subfolders.
                list_files = Directory
                    .EnumerateFiles(PathZeitraum, "saldenliste*" + ".txt".ToLower(), System.IO.SearchOption.AllDirectories)
                    .ToList();
                // More than one balance list means several years are present; the error is
                // reported and the entry goes back with Result false and an empty client number,
                // before any reading.
                if (list_files.Count > 1)
                {
                    // Called for its effect; the string from ToString is not kept.
                    Neuer_Mandantenstamm
                        .Error_AnzahlJahre_Result(list_files.Count, NameDerKlasse.Split('.').Last())
                        .ToString();
                    list_files.Clear();
                    Neuer_Mandantenstamm.Mandantennummer = string.Empty;
                    Neuer_Mandantenstamm.Result = false;
                    Liste_Mandantenstamm.Add(Neuer_Mandantenstamm);
                    return Liste_Mandantenstamm;
                }
                /* ---------- Einlesung für Saldenliste-------------- */
                try
                {
                    List<string> list_files_saldenliste = new List<string>();
                    List<string> list_files_bilanzsatz = new List<string>();

                    list_files_saldenliste = Directory
                            .EnumerateFiles(PathZeitraum, "saldenliste*" + ".txt".ToLower(), System.IO.SearchOption.AllDirectories)
                            .ToList();
                    // With no balance list found, nothing is read, and SkrParameter and
                    // PathOriginalFibu stay unset.
                    if (list_files_saldenliste.Count > 0)
                    {

                        // Only the first match is read; the check above allows at most one.
                        list_files_bilanzsatz = File.ReadAllLines(list_files_saldenliste[0], encoding).ToList();

                        var _Bank = string.Empty;
                        // Each of the seven scans searches from the top for the first row whose
                        // label field, unquoted and lower-cased, starts with a given prefix, and
                        // takes its number field. Convert.ToInt64 then ToString drops leading
                        // zeros: "001200" becomes "1200". A label not found leaves the value
                        // empty. A non-numeric number field, or a row with no semicolon, throws to
                        // the catch below.
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                _Bank = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _Bank = Convert.ToString(Convert.ToInt64(_Bank));
                                break;
                            }
                        }
                        var _Debitoren = string.Empty;
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                _Debitoren = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _Debitoren = Convert.ToString(Convert.ToInt64(_Debitoren));
                                break;
                            }
                        }
                        var _Geldtransit = string.Empty;
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                _Geldtransit = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _Geldtransit = Convert.ToString(Convert.ToInt64(_Geldtransit));
                                break;
                            }
                        }
                        var _Kasse = string.Empty;
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                _Kasse = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _Kasse = Convert.ToString(Convert.ToInt64(_Kasse));
                                break;
                            }
                        }
                        var _EDV = string.Empty;
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                _EDV = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _EDV = Convert.ToString(Convert.ToInt64(_EDV));
                                break;
                            }
                        }
                        var _Gewinn = string.Empty;
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            // The row whose label starts with "saldenvorträge, sachkonten"
                            // supplies the value stored as _Gewinn.
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                _Gewinn = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _Gewinn = Convert.ToString(Convert.ToInt64(_Gewinn));
                                break;
                            }
                        }
                        var _kreditoren = string.Empty;
                        for (var x = 0; x < list_files_bilanzsatz.Count; x++)
                        {
                            if (list_files_bilanzsatz[x].Split(';').ElementAt(Flag_SpalteStart).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                _kreditoren = list_files_bilanzsatz[x].Split(';').ElementAt(Flag_ZeileStart).Replace("\"", string.Empty);
                                _kreditoren = Convert.ToString(Convert.ToInt64(_kreditoren));
                                break;
                            }
                        }

                        // All seven account numbers go to the range setup together. An exception
                        // in any lookup above jumps to the catch, which shows it, so SkrParameter
                        // and PathOriginalFibu are then never set.
                        Neuer_Mandantenstamm.SkrParameter(
                            Neuer_Mandantenstamm,
                            _Bank,
                            _Debitoren,
                            _Geldtransit,
                            _Kasse,
                            _EDV,
                            _Gewinn,
                            _kreditoren
                            );


                        // The client's original accounting folder is the folder that holds the
                        // balance list.
                        var _fi = new FileInfo(list_files_saldenliste[0]);
                        Neuer_Mandantenstamm.PathOriginalFibu = _fi.DirectoryName;
                    }
                    // Both lists are emptied only on the path without an exception.
                    list_files_saldenliste.Clear();
                    list_files_bilanzsatz.Clear();
                }
                catch (Exception ex)
                {
                    // After the message the method goes on, so the entry is still returned, with
                    // whatever fields were set before the failure.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                /* ---------- Einlesung für Saldenliste-------------- */



            }
            else if (analyse.ErrorResult(ProviderName).ToString() == "OK")  /* ----- Prüfung ob das ausgewählte Programm für die Aufbereitung von Steuerberater Zahlungsdaten gedacht ist ----- */
            {
                // Reached when recognition failed and ErrorResult answers "OK": the entry goes
                // back with an empty client number and without the provider name or the steps
                // below.
                Neuer_Mandantenstamm.Mandantennummer = string.Empty;
                Liste_Mandantenstamm.Add(Neuer_Mandantenstamm);
                return Liste_Mandantenstamm;
            }

            // Set for every entry that gets past the checks above, including failed recognition
            // whose ErrorResult was not "OK".
            Neuer_Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();

            // Personal accounts are one digit longer than general-ledger accounts: a length of "4"
            // gives "5". A non-numeric length throws here, outside any try.
            if (!string.IsNullOrEmpty(Neuer_Mandantenstamm.LaengeSachkonten))
            {
                Neuer_Mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(Neuer_Mandantenstamm.LaengeSachkonten) + 1);
                Neuer_Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                Neuer_Mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
            }

            /* --------- Mandantenstammprüfung ----------------------------------- */
            List<string> list_files_M = new List<string>();
            // A saved client master file anywhere under the folder is passed on in full to
            // MandantenstammGespeichert.
            list_files_M = Directory
                .EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories)
                .ToList();
            if (list_files_M.Count > 0)
            {
                Neuer_Mandantenstamm.MandantenstammGespeichert(Neuer_Mandantenstamm, list_files_M);
            }


            // One entry is returned on every path.
            Liste_Mandantenstamm.Add(Neuer_Mandantenstamm);
            return Liste_Mandantenstamm;
        }

        /// <summary>
        /// Entry point for the import. It finds the input files, reads master data and balances,
        /// and then makes bookings from one of two sources. The thirdPartyProvidersImport instance
        /// and static lists on ThirdPartyProvidersImport receive all results.
        /// </summary>
        public void DatenEinlesen(
            ThirdPartyProvidersImport thirdPartyProvidersImport, 
            Faktoren faktoren, 
            Kontenrahmen kontenrahmen_Alt, 
            Kontenrahmen kontenrahmen_Neu)
        {

            string path_Saldenliste = string.Empty;
            string path_Kontoblatt = string.Empty;
            // All .txt files under the import path, in every subfolder, are checked; if several
            // match the same pattern, the last one enumerated wins.
            foreach (var fileName in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {

                var fileInfo = new FileInfo(fileName);
                var name = fileInfo.Name.ToLower();
                // A name that contains both words counts only as a balance list, because of the
                // else-if.
                if (name.Contains("saldenliste"))
                {
                    // The path is kept only when the matching checkbox flag is set, so a cleared
                    // flag acts like a missing file.
                    if (faktoren.Chk_Sachkonten) path_Saldenliste = fileInfo.FullName;
                }
                else if (name.Contains("kontoblatt"))
                {
                    if (faktoren.Chk_Buchungen) path_Kontoblatt = fileInfo.FullName;
                }
            }

            // Master data and balances are read before any bookings.
            if (!string.IsNullOrEmpty(path_Saldenliste)) Sachkontenstamm(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // 0 builds bookings from the account sheet, 1 derives them from the balance list, and
            // any other value makes none. Mode 1 also needs Chk_Sachkonten, since path_Saldenliste
            // is only set under that flag.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Kontoblatt)) Buchungen(path_Kontoblatt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(path_Saldenliste)) Buchungen_Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


        }
        /// <summary>
        /// Reads the balance list into master data and balances. Columns: 0 number, 1 label, 3/4
        /// opening debit and credit, 5/6 monthly debit and credit, 7/8 year debit and credit. Each
        /// row is sorted into general ledger, debtor or creditor by its number's range, and the
        /// lists are sorted by number at the end.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row comes back as an array of fields split on ';'; quotes are still present and
            // are removed field by field.
            var _list_csv = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var _x = 0;
            foreach (var _line in _list_csv.Skip(1))
            {
                // One-based count of data rows, passed to ErrorResult so that messages name the
                // failing row.
                _x++;
                var stammsachkonto = new Sachkonto();
                var stammunterkonto = new Unterkonto();
                var stammdebkredKonto = new Personenkonto();
                var saldo = new Saldo();

                try
                {

                    // Master records are dated at the start of the fiscal year, balances at its
                    // end, and every balance is offset against the clearing account.
                    stammsachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;


                    stammsachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Quotes are removed and numeric values are rewritten through double, so
                    // "01200" becomes "1200"; non-numeric text stays as it is.
                    stammsachkonto.AltKonto = _line[0].Replace("\"", "");
                    double no;
                    if (double.TryParse(stammsachkonto.AltKonto, out no)) stammsachkonto.AltKonto = no.ToString();


                    // Maps the old number into the new chart of accounts; KrWechselAktiv is passed
                    // through and also decides below how a non-numeric result is handled.
                    stammsachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsachkonto.AltKonto, faktoren.KrWechselAktiv);




                    double n;
                    // A non-numeric converted number always ends the row here. Without a chart
                    // change it is marked rejected and listed in the static chart-hint list. With
                    // a chart change it is skipped with no record.
                    if (!double.TryParse(stammsachkonto.KONTO, out n))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammsachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(stammsachkonto);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    // The short name and the full name both come from column 1.
                    stammsachkonto.KURZBEZ = _line[1].Replace("\"", "");
                    stammsachkonto.BEZEICHNUNG = _line[1].Replace("\"", "");


                    // A dot in the converted number marks a sub-account: "1200.01" keeps "1200" as
                    // the account and passes "01" with the label to UnterkontoSachkontoErmitteln.
                    // The main account's names are then cleared.
                    var _unterkonto_split = stammsachkonto.KONTO.Split('.');
                    if (_unterkonto_split.Length > 1)
                    {
                        stammsachkonto.KONTO = _unterkonto_split[0];
                        stammunterkonto.UnterkontoSachkontoErmitteln(
                            Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                            faktoren.Wj_Beginn,
                            _unterkonto_split[1],
                            stammsachkonto.BEZEICHNUNG,
                            _unterkonto_split[0]
                            );
                        stammsachkonto.KURZBEZ = "";
                        stammsachkonto.BEZEICHNUNG = "";
                    }

                    double nu;
                    // Number widening runs only when the account is numeric.
                    if (double.TryParse(stammsachkonto.KONTO, out nu)) stammsachkonto.Sachkonto_Nummern_Erweitern(stammsachkonto, faktoren);








                    // The range test uses the old number times Multiplikator_Sachkonten. With a
                    // multiplier of 1, Von_Debitoren 10000, Bis_Sachkonten 9999 and Von_Kreditoren
                    // 70000: 1200 is general ledger, 10005 debtor, and 70010 falls to the creditor
                    // branch. A non-numeric old number throws here to the catch.
                    if ((Convert.ToInt64(stammsachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Debitoren) /* ---------- Sachkonten ----------- */
                    {

                        stammsachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammsachkonto);
                        // A sub-account is added only when the dot split above marked it with
                        // record type "UK".
                        if (stammunterkonto.SATZARTUKTO == "UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammunterkonto);


                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.TypKonto = "S";
                        saldo.AltKonto = stammsachkonto.AltKonto;
                        saldo.KONTO = stammsachkonto.KONTO;
                        saldo.BEZEICHNUNG = stammsachkonto.BEZEICHNUNG;

                        saldo.EbSoll = Convert.ToDouble(_line[3].Replace("\"", "").Replace(".", ","));
                        saldo.EbHaben = Convert.ToDouble(_line[4].Replace("\"", "").Replace(".", ","));
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        // Columns 5 and 6 hold the last month's debit and credit movement.
                        saldo.JvkzSoll = Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ","));
                        saldo.JvkZHaben = Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ","));
                        // These two values go through the same dot-to-comma step as the fields
                        // set just above.
                        saldo.SaldoLetzterMonat(Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ",")), Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ",")), faktoren);

                        // Year totals from columns 7 and 8 give the closing balance, and the
                        // year's movement is closing minus opening. With EndSaldo 2000 and EbSaldo
                        // 1299.5, JahrBewegung is 700.5.
                        saldo.SaldoJahrSoll = Convert.ToDouble(_line[7].Replace("\"", "").Replace(".", ","));
                        saldo.SaldoJahrHaben = Convert.ToDouble(_line[8].Replace("\"", "").Replace(".", ","));
                        saldo.EndSaldo = Math.Round(saldo.SaldoJahrSoll - saldo.SaldoJahrHaben, 2);

                        saldo.JahrBewegung = Math.Round(saldo.EndSaldo - saldo.EbSaldo, 2);


                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammsachkonto);

                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if ((Convert.ToInt64(stammsachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten) > faktoren.Neu_Skr_Bis_Sachkonten &&
                             (Convert.ToInt64(stammsachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        /* ---------- Debitoren ----------- */
                        stammdebkredKonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stammdebkredKonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stammdebkredKonto.TypKonto = "D";
                        stammdebkredKonto.AltKonto = _line[0].Replace("\"", "");



                        // Personal accounts use their own converter on the unnormalised old
                        // number, which keeps leading zeros here.
                        stammdebkredKonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammdebkredKonto.AltKonto, faktoren.KrWechselAktiv);




                        // The multiplier is applied only above 1: "10005" with a multiplier of 10
                        // becomes "100050".
                        if (faktoren.Multiplikator_Personenkonten > 1) stammdebkredKonto.KONTO = Convert.ToString(Convert.ToInt64(stammdebkredKonto.KONTO) * faktoren.Multiplikator_Personenkonten);


                        // The converted debtor number must lie within Von_Debitoren to
                        // Bis_Debitoren. Outside it, the dialog decides: OK lists the account as a
                        // hint and skips the row, and any other answer leaves the method at once,
                        // without the final sorting.
                        if (Convert.ToInt64(stammdebkredKonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammdebkredKonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (stammdebkredKonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdebkredKonto);
                                continue;
                            }
                            else return;
                        }

                        stammdebkredKonto.KURZBEZ = _line[1].Replace("\"", "");
                        stammdebkredKonto.BEZEICHNUNG = _line[1].Replace("\"", "");
                        // All three name fields of the personal account take column 1.
                        stammdebkredKonto.BEZEICHNUNG2 = _line[1].Replace("\"", "");

                        // The balance fields and formulas are the same as in the general-ledger
                        // branch, with type "D".
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.TypKonto = "D";
                        saldo.AltKonto = stammdebkredKonto.AltKonto;
                        saldo.KONTO = stammdebkredKonto.KONTO;
                        saldo.BEZEICHNUNG = stammsachkonto.BEZEICHNUNG;

                        saldo.EbSoll = Convert.ToDouble(_line[3].Replace("\"", "").Replace(".", ","));
                        saldo.EbHaben = Convert.ToDouble(_line[4].Replace("\"", "").Replace(".", ","));
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        saldo.JvkzSoll = Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ","));
                        saldo.JvkZHaben = Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ","));
                        saldo.SaldoLetzterMonat(Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ",")), Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ",")), faktoren);

                        saldo.SaldoJahrSoll = Convert.ToDouble(_line[7].Replace("\"", "").Replace(".", ","));
                        saldo.SaldoJahrHaben = Convert.ToDouble(_line[8].Replace("\"", "").Replace(".", ","));
                        saldo.EndSaldo = Math.Round(saldo.SaldoJahrSoll - saldo.SaldoJahrHaben, 2);

                        saldo.JahrBewegung = Math.Round(saldo.EndSaldo - saldo.EbSaldo, 2);


                        // Debtors go only to the debtor lists, not to the general-ledger lists.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stammdebkredKonto);
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        /* ---------- Kreditoren ----------- */
                        stammdebkredKonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // Same steps as the debtor branch, with type "K" and the creditor range
                        // Von_Kreditoren to Bis_Kreditoren.
                        stammdebkredKonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        stammdebkredKonto.TypKonto = "K";
                        stammdebkredKonto.AltKonto = _line[0].Replace("\"", "");



                        stammdebkredKonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammdebkredKonto.AltKonto, faktoren.KrWechselAktiv);




                        if (faktoren.Multiplikator_Personenkonten > 1) stammdebkredKonto.KONTO = Convert.ToString(Convert.ToInt64(stammdebkredKonto.KONTO) * faktoren.Multiplikator_Personenkonten);


                        // The creditor range check works like the debtor one: OK skips the row
                        // with a hint, and any other answer ends the whole method.
                        if (Convert.ToInt64(stammdebkredKonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stammdebkredKonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (stammdebkredKonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdebkredKonto);
                                continue;
                            }
                            else return;
                        }


                        stammdebkredKonto.KURZBEZ = _line[1].Replace("\"", "");
                        stammdebkredKonto.BEZEICHNUNG = _line[1].Replace("\"", "");
                        stammdebkredKonto.BEZEICHNUNG2 = _line[1].Replace("\"", "");

                        // Balance fields follow the same column layout and rounding as the other
                        // two branches.
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.TypKonto = "K";
                        saldo.AltKonto = stammdebkredKonto.AltKonto;
                        saldo.KONTO = stammdebkredKonto.KONTO;
                        saldo.BEZEICHNUNG = stammsachkonto.BEZEICHNUNG;

                        saldo.EbSoll = Convert.ToDouble(_line[3].Replace("\"", "").Replace(".", ","));
                        saldo.EbHaben = Convert.ToDouble(_line[4].Replace("\"", "").Replace(".", ","));
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        saldo.JvkzSoll = Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ","));
                        saldo.JvkZHaben = Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ","));
                        saldo.SaldoLetzterMonat(Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ",")), Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ",")), faktoren);

                        saldo.SaldoJahrSoll = Convert.ToDouble(_line[7].Replace("\"", "").Replace(".", ","));
                        saldo.SaldoJahrHaben = Convert.ToDouble(_line[8].Replace("\"", "").Replace(".", ","));
                        saldo.EndSaldo = Math.Round(saldo.SaldoJahrSoll - saldo.SaldoJahrHaben, 2);

                        saldo.JahrBewegung = Math.Round(saldo.EndSaldo - saldo.EbSaldo, 2);


                        // Creditors go only to the creditor lists.
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stammdebkredKonto);
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }


                }
                catch (Exception e)
                {
                    // Any exception in the row, such as a non-numeric amount or a missing column,
                    // goes to ErrorResult with the row count. "OK" moves to the next row, and any
                    // other answer stops reading and skips the sorting below.
                    if (stammsachkonto.ErrorResult(e, _x).ToString() == "OK") continue;
                    else return;
                }




            }
            // The parsed rows are no longer needed once every row has been handled.
            _list_csv.Clear();

            try
            {
                // Each list is sorted by its number as Int64. Distinct then drops entries that the
                // element type treats as equal, keeping the first in sorted order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.Distinct().ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.Distinct().ToList();


                // Balances are sorted but not de-duplicated.
                thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Reads the account sheet: one booking per row, with the account in column 0 and the date
        /// in 2. It also takes the document number in 3, text in 4, counter account in 5, debit and
        /// credit in 6 and 7, free fields in 8–10 and the entry number in 12. Rows that are
        /// skipped, rejected or zero-valued are not added.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts here are parsed with en-US rules, so "1234.56" reads with a dot as decimal
            // point, unlike the comma step used for the balance list.
            var ci = CultureInfo.CreateSpecificCulture("en-US");

            var _list_csv = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var _x = 0;
            foreach (var _line in _list_csv.Skip(1))
            {
                _x++;
                var buchung = new Buchung();

                var stammunterkonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Dashes in the date become dots before Convert.ToDateTime parses it with the
                    // current culture; a date that fails throws to the row's catch.
                    buchung.BUCHUNGSDATUMTAG = _line[2].Replace("\"", "").Replace("-", ".");
                    // The fiscal-year month is worked out from the fiscal year start and this
                    // date.
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.AltKonto = _line[0].Replace("\"", "");
                    double _no;
                    // Same numeric normalisation as for master data, so leading zeros are dropped.
                    if (double.TryParse(buchung.AltKonto, out _no)) buchung.AltKonto = _no.ToString();


                    var skip = false;
                    double il;
                    // Numeric accounts are checked against the skip list in integer form, and
                    // others as text; a skipped account produces no booking and no hint.
                    if (double.TryParse(buchung.AltKonto, out il)) skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    else skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                    if (skip)
                    {
                        continue;
                    }


                    // Ermitteln_Konto works out the new account and may mark the booking rejected;
                    // a rejected booking is listed as a hint and not imported.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stammunterkonto).ToString();


                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }



                    // The document date is the same column as the booking date, and it is checked
                    // against the booking day.
                    buchung.BELEGDATUM = _line[2].Replace("\"", "").Replace("-", ".");
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BELEGNR = _line[3].Replace("\"", "");
                    // Semicolons are removed from the text.
                    buchung.BUCHUNGSTEXT = _line[4].Replace("\"", "").Replace(";", "");

                    buchung.AltGegenkonto = _line[5].Replace("\"", "");
                    // An empty counter account falls back to the clearing account number.
                    if (buchung.AltGegenkonto == "") buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    try
                    {
                        // A failed parse shows the unreadable value in a message, and the row is
                        // skipped.
                        buchung.BetragSoll = Convert.ToDouble(_line[6].Replace("\"", ""), ci) * 1;
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("Fehler Betrag Soll " + _line[6].Replace("\"", ""), "Kristischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        continue;
                    }
                    try
                    {
                        // Same parse and error handling as the debit amount, using column 7.
                        buchung.BetragHaben = Convert.ToDouble(_line[7].Replace("\"", ""), ci) * 1;
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("Fehler Betrag Haben " + _line[7].Replace("\"", ""), "Kristischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        continue;
                    }



                    // Debit minus credit, rounded to cents: 0 and 250.75 give -250.75. A row whose
                    // result is zero is skipped.
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    if (buchung.BETRAG == 0) continue;





                    // The original counter account is kept in the first free field, next to
                    // columns 8 to 10.
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                    buchung.BU_FREIESFELD2 = _line[8].Replace("\"", "");
                    buchung.BU_FREIESFELD3 = _line[9].Replace("\"", "");
                    buchung.BU_FREIESFELD4 = _line[10].Replace("\"", "");

                    buchung.Buchungssatznummer = _line[12].Replace("\"", "");




                    // The type comes from the old number times Multiplikator_Personenkonten.
                    // Inside the debtor range it is "D", inside the creditor range "K", and
                    // everything else is "S". With a multiplier of 10 and debtors 100000–699999,
                    // old number 10005 gives 100050, so "D".
                    if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &
                        Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        buchung.TypKonto = "D";
                    }
                    else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren &
                              Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        buchung.TypKonto = "K";
                    }
                    else
                    {
                        buchung.TypKonto = "S";
                    }

                    // Requires a numeric counter account. Otherwise the exception reports the row
                    // as an error.
                    buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);

                    // Only rows that pass every check above are added.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e)
                {
                    // ErrorResult decides as in Sachkontenstamm: "OK" skips the row, and anything
                    // else ends the read.
                    if (buchung.ErrorResult(e, _x).ToString() == "OK") continue;
                    else return;
                }
            }

            _list_csv.Clear();
        }
        /// <summary>
        /// Builds bookings from the balance list instead of the account sheet. Each row can give up
        /// to three: an opening-balance carry-forward (key "7"), a debit month carry-forward and a
        /// credit month carry-forward (both key "4"). All three are dated through
        /// faktoren.BuchungsMonat.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var _list_csv = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var _x = 0;
            foreach (var _line in _list_csv.Skip(1))
            {
                _x++;

                var stammsachkonto = new Sachkonto();
                var stammdebkredKonto = new Personenkonto();
                var saldo = new Saldo();
                var buchung = new Buchung();
                var stammunterkonto = new Unterkonto();

                // Always 0, used as the booking circle of every created booking.
                var waehrung = 0;
                var altkonto = string.Empty;
                var konto = string.Empty;
                var ukonto = string.Empty;
                try
                {

                    // The first Buchung exists only to resolve and check the account; it is not
                    // added to any list.
                    buchung.AltKonto = _line[0].Replace("\"", string.Empty);
                    double _no;
                    if (double.TryParse(buchung.AltKonto, out _no)) buchung.AltKonto = _no.ToString();


                    var skip = false;
                    double ik;
                    // Same skip check as in Buchungen: the integer form for numeric accounts, the
                    // raw text otherwise.
                    if (double.TryParse(buchung.AltKonto, out ik)) skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    else skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                    if (skip)
                    {
                        continue;
                    }


                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stammunterkonto).ToString();


                    // Rejected accounts are listed as hints and make no bookings.
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // The resolved numbers are kept because buchung is replaced by a new object
                    // for each booking created below.
                    altkonto = buchung.AltKonto;
                    konto = buchung.KONTO;
                    ukonto = buchung.UKONTO_KONTO;

                    // Rows whose new account is one of the three opening-balance accounts are
                    // skipped, so none of them is posted against itself.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) continue;


                    // Opening debit minus credit, with the same dot-to-comma parsing as in
                    // Sachkontenstamm; only a non-zero result makes a booking.
                    saldo.EbSoll = Convert.ToDouble(_line[3].Replace("\"", "").Replace(".", ","));
                    saldo.EbHaben = Convert.ToDouble(_line[4].Replace("\"", "").Replace(".", ","));
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                    if (saldo.EbSaldo != 0)
                    {
                        buchung = new Buchung();
                        stammunterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = waehrung;
                        buchung.BUCHUNGSSL = "7";

                        buchung.AltKonto = altkonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = ukonto;


                        // The counter account depends on the range. Up to Bis_Sachkonten, scaled
                        // by the ledger multiplier, it is the ledger opening account. Inside the
                        // debtor range, scaled by the personal multiplier, it is the debtor one.
                        // Anything else uses the creditor one.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &&
                                 Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }


                        // The signed opening balance is booked as is: 1299.5 debit-heavy stays
                        // 1299.5, and a credit-heavy balance is negative.
                        buchung.BETRAG = saldo.EbSaldo;





                        // Opening bookings always go to fiscal month 1. The document number is the
                        // account plus "_1", for example "1200_1".
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // The month's debit movement is booked as a positive amount against the
                    // clearing account.
                    saldo.JvkzSoll = Convert.ToDouble(_line[5].Replace("\"", "").Replace(".", ","));
                    if (saldo.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        stammunterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = waehrung;
                        buchung.BUCHUNGSSL = "4";

                        buchung.AltKonto = altkonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = ukonto;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = saldo.JvkzSoll;
                        // The month comes from Saldo_LetzterMonat_WjMonat, and the date, calendar
                        // month and year and document number follow from it.
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // The month's credit movement becomes a separate booking.
                    saldo.JvkZHaben = Convert.ToDouble(_line[6].Replace("\"", "").Replace(".", ","));
                    if (saldo.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        stammunterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = waehrung;
                        buchung.BUCHUNGSSL = "4";

                        buchung.AltKonto = altkonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = ukonto;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // Credit is booked negated: 300 becomes -300, so debit and credit of the
                        // same month stay two entries.
                        buchung.BETRAG = saldo.JvkZHaben * -1;

                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);



                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception e)
                {
                    // Any exception in the row goes to ErrorResult through the booking current at
                    // that point. "OK" skips the row, and any other answer ends the read; bookings
                    // already added for that row stay in ListeBuchung.
                    if (buchung.ErrorResult(e, _x).ToString() == "OK") continue;
                    else return;
                }




            }

            // The parsed rows are released once all rows are handled.
            _list_csv.Clear();
        }





    }
}
