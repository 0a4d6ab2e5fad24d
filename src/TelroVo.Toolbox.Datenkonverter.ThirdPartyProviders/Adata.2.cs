/*
 * Detects and imports one third-party accounting export made of a booking CSV, account-master text
 * files, a balance list and an index.xml. CanConvert checks that the file set is complete,
 * MandantenstammAusWirtschaftsjahr builds the client record, and DatenEinlesen picks files from
 * Path_Import and runs the readers in a fixed order. The booking CSV is parsed once and cached in
 * listeBuchungen, which Verdichtungskonten and Kontenblatt share. Verdichtungskonten also fills
 * Dict_Verdichtung, which Personenkonten reads later, and dictSkipkonten, which the booking
 * readers consult. Each reader appends to lists on ThirdPartyProvidersImport, sends unmappable
 * accounts to static hint lists, and asks the user whether to continue when a row throws.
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
    public class Adata : IThirdPartyProvider
    {
        /// <summary>
        /// Defaults to 1 and stays user-settable, unlike the fixed switches below, which are
        /// expression-bodied constants of this provider.
        /// </summary>
        public int cbx_Aufbereitung { get; set; } = 1;
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public string Aufbereitungsart => "Verrechnungskonto";
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => true;
        public bool Steuerschluessel_Verwaltung => false;


        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;

        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;

        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;

        /// <summary>
        /// Enabled false with Checked true means the client step always runs for this provider but
        /// cannot be switched off.
        /// </summary>
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;

        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;

        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;

        public bool chk_SaldenListen_Enabled => true; 
        public bool chk_SaldenListen_Checked => true;

        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => true;
  
        public bool skipKonten_Standard => false;
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;

        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// Without a ToString override this is the full type name, so Split('.').Last() in
        /// MandantenstammAusWirtschaftsjahr yields "Adata".
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// All four flags must be set by some file in the list, and their order does not matter.
        /// For example, {"Index.XML", "FIBG_2020.csv", "Sachkonten.txt", "Personenkonten.txt"}
        /// returns true, while dropping index.xml returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The first three names match as substrings of the lower-cased file name, and
            // index.xml must match the whole name.
            const string str_GDPdU_Verzeichnis = "index.xml";
            const string str_Buchungen = "fibg";
            const string str_Sachstamm = "sachkonten";
            const string str_Personenstamm = "personenkonten";
            var Stamm_Sachkonten_vorhanden = false;
            var Stamm_Buchungen_vorhanden = false;
            var Stamm_Personen_Debitoren_vorhanden = false;
            var Stamm_GDPdU_Verzeichnis_vorhanden = false;

            foreach (var File in FremdanbieterInfos)
            {
                var fileinfo = new FileInfo(File);

                if (fileinfo.Name.ToLower().Contains(str_Buchungen))
                {
                    Stamm_Buchungen_vorhanden = true;
                }
                if (fileinfo.Name.ToLower().Contains(str_Sachstamm))
                {
                    Stamm_Sachkonten_vorhanden = true;

                }
                if (fileinfo.Name.ToLower().Contains(str_Personenstamm))
                {
                    Stamm_Personen_Debitoren_vorhanden = true;
                }
                // Equals rather than Contains, so a name such as "index.xml.bak" does not count.
                if (fileinfo.Name.ToLower().Equals(str_GDPdU_Verzeichnis))
                {
                    Stamm_GDPdU_Verzeichnis_vorhanden = true;
                }
            }

            // The personenkonten file alone satisfies the Debitoren flag, since no separate
            // Kreditoren file is looked for.
            return Stamm_Buchungen_vorhanden && Stamm_Sachkonten_vorhanden && Stamm_Personen_Debitoren_vorhanden && Stamm_GDPdU_Verzeichnis_vorhanden;

        }

        /// <summary>
        /// SetControls uses this as the only provider name that unlocks the default controls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            var list = new List<string> { "Adata" };
            return list;
        }

        public bool SetControls(string ProviderName)
        {
            var defaultcontrols = false;
            var list = EmbeddedProvider();

            foreach (var strProvider in list)
            {
                // Ordinal, case-sensitive comparison, so "adata" returns false and only "Adata"
                // returns true.
                if (strProvider == ProviderName)
                {
                    defaultcontrols = true;
                    break;
                }
            }
            return defaultcontrols;
        }

        /// <summary>
        /// Parse cache for the booking CSV, set on the first call and reused after that.
        /// </summary>
        List<string[]> listeBuchungen;
        private List<string[]> GetBuchungen(string path)
        {
            if (listeBuchungen == null)
            {
                // Only the first path is parsed. Later calls on the same instance get the cached
                // rows back whatever path they pass. This is why Verdichtungskonten and
                // Kontenblatt, which DatenEinlesen gives the same fib file, read the file only
                // once.
                listeBuchungen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            }

            return listeBuchungen;
        }

        /// <summary>
        /// Windows-1252 (Western European), used by every PrepareData call in this class.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// Maps a personal account number, normalised through long.ToString, to its collective
        /// account. It is filled by Verdichtungskonten and read by Personenkonten. Nothing here
        /// clears it, and the first mapping for an account is kept.
        /// </summary>
        Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        ///*ERKENNUNG DES MANDANTENSTAMMS*///
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Always returns a one-element list. Depending on the path taken, the element is an
            // error entry, a manual-conversion placeholder or the detected client.
            var analyse = new Analyse();
            var listeMandantenstamm = new List<Mandantenstamm>();
            var saldenlisteMandantenstamm = new Mandantenstamm();

            // Only the literal "manuell" runs the interactive file check. Any other value skips it
            // and treats the check as passed.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, saldenlisteMandantenstamm);
            }
            else
            {
                saldenlisteMandantenstamm.Result = true;
            }


            // When the user does not answer OK, control falls through to the Provider assignment
            // below, and the failed entry is still returned.
            if (!saldenlisteMandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName) == DialogResult.OK)
                {
                    saldenlisteMandantenstamm.Mandantennummer = string.Empty;
                    listeMandantenstamm.Add(saldenlisteMandantenstamm);
                    return listeMandantenstamm;
                }
            }
            else
            {
                // Searches subfolders too. Exactly one fibg*.csv per period folder is expected,
                // because a second file would mean more than one fiscal year.
                var fileinfo = Directory.EnumerateFiles(PathZeitraum, "fibg*.csv", SearchOption.AllDirectories).ToList();

                // With two or more files the user is told the count, and a placeholder marked
                // Result = false is returned in place of a client.
                if (fileinfo.Count > 1)
                {
                    saldenlisteMandantenstamm.Error_AnzahlJahre_Result(fileinfo.Count, NameDerKlasse.Split('.').Last());
                    fileinfo.Clear();
                    saldenlisteMandantenstamm.Mandantennummer = string.Empty;
                    saldenlisteMandantenstamm.Name1 = "Manuelle Konvertierung erforderlich";
                    saldenlisteMandantenstamm.Kurzbezeichnung = saldenlisteMandantenstamm.Name1;
                    saldenlisteMandantenstamm.Result = false;
                    listeMandantenstamm.Add(saldenlisteMandantenstamm);
                    return listeMandantenstamm;
                }

                // The single booking file is recorded as the source of the original ledger.
                saldenlisteMandantenstamm.PathOriginalFibu = fileinfo.First();
                saldenlisteMandantenstamm.Name1 = "Adata GDPdU";
                saldenlisteMandantenstamm.Kurzbezeichnung = saldenlisteMandantenstamm.Name1;

                // A client master saved by an earlier run, if found anywhere under the period
                // folder, is applied on top of the defaults just set.
                var existingMandantenstamm = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

                if (existingMandantenstamm.Count > 0)
                {
                    saldenlisteMandantenstamm.MandantenstammGespeichert(saldenlisteMandantenstamm, existingMandantenstamm);
                }

            }

            // For example, "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Adata" becomes
            // "Adata".
            saldenlisteMandantenstamm.Provider = NameDerKlasse.Split('.').Last();
            listeMandantenstamm.Add(saldenlisteMandantenstamm);

            return listeMandantenstamm;
        }

        ///***DATEN EINLESEN***///
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // The loops below collect paths only, and the reader calls after them run in a
            // dependency order. When several files match a pattern, the last one enumerated wins.
            FileInfo fileinfo;

            var pathBuchung = string.Empty;
            var pathPersonen = string.Empty;
            var pathSachkonto = string.Empty;
            var pathSaldenliste = string.Empty;
            var pathVerdichtugskonto = string.Empty;

            //Dateien einlesen
            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.TopDirectoryOnly))
            {
                // Only top-level .txt files are read: the personal-account list, the
                // general-ledger account list and the balance list.
                fileinfo = new FileInfo(file);

                var filename = fileinfo.Name.ToLower();

                // The else-if chain tests the name patterns in order, so a name matching several
                // patterns is assigned to the first one only.
                if (filename.Contains("personenkonten"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathPersonen = fileinfo.FullName;
                    }

                }
                else if (filename.Contains("sachkonten"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        pathSachkonto = fileinfo.FullName;
                    }

                }
                else if (filename.Contains("saldenliste"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        pathSaldenliste = fileinfo.FullName;

                    }

                }


            }

            // The fib CSV is recorded in two roles. It always serves as the source for collective
            // accounts, and it is the booking source only when bookings are selected.
            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.TopDirectoryOnly))
            {
                fileinfo = new FileInfo(file);

                if (fileinfo.Name.ToLower().Contains("fib"))
                {
                    pathVerdichtugskonto = fileinfo.FullName;

                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchung = fileinfo.FullName;
                    }

                }
            }


            //Analyse
            if (!string.IsNullOrEmpty(pathVerdichtugskonto))
            {
                // Must run first. It fills Dict_Verdichtung for Personenkonten and rebuilds
                // dictSkipkonten, which both booking readers use to leave out collective accounts.
                Verdichtungskonten(pathVerdichtugskonto, faktoren, kontenrahmen_Alt);
            }

            if (!string.IsNullOrEmpty(pathSachkonto))
            {
                Sachkonten(pathSachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(pathPersonen))
            {
                Personenkonten(pathPersonen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // 0 builds individual bookings from the fib CSV, and 1 builds summary bookings from
            // the balance list. Any other value creates no bookings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(pathBuchung))
                {
                    Kontenblatt(pathBuchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(pathSaldenliste))
                {
                    Buchungen_Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // Balances are read whenever the balance file was selected, independent of the booking
            // mode above.
            if (!string.IsNullOrEmpty(pathSaldenliste))
            {
                Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Rebuilds the skip list from scratch and records, for each personal account, the
        /// general-ledger account it rolls up into. Column 2 holds the account and column 13 its
        /// collective account.
        /// </summary>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // Clearing first keeps skip entries from an earlier import out of this run.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // This first call parses and caches the file, and Kontenblatt reuses the cached rows.
            var listeBuchungen = GetBuchungen(path);

            foreach (var Item in listeBuchungen)
            {
                var KontonummerMandant = "0";

                var KontonummerAlt = "0";

                // General-ledger rows keep both numbers at "0" and are dropped by the zero test
                // below. Only personal-account rows can add mappings.
                if (Item[1].Replace("\"", "") != "Sachkonto")
                {
                    // Rows with a non-numeric account or collective account are skipped. Parsing
                    // to long and back removes leading zeros, for example "0012345" becomes
                    // "12345".
                    if (!long.TryParse(Item[2].Replace("\"", ""), out long konto) || !long.TryParse(Item[13].Replace("\"", ""), out long verdichtung))
                        continue;

                    KontonummerMandant = konto.ToString();

                    KontonummerAlt = verdichtung.ToString();
                }


                // Zero means no collective account, so nothing is mapped or skipped.
                if (Convert.ToInt64(KontonummerAlt) != 0)
                {

                    // The first mapping per account is kept. Later rows for the same account, one
                    // per booking, are ignored.
                    if (!Dict_Verdichtung.ContainsKey(KontonummerMandant))
                    {
                        Dict_Verdichtung.Add(KontonummerMandant, KontonummerAlt);
                    }

                    // Every collective account is skipped when bookings are read, so its amounts
                    // are not counted twice next to the personal accounts.
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(KontonummerAlt))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(KontonummerAlt, 0);
                    }
                }

            }
        }

        /// <summary>
        /// Reads the general-ledger account list, which is comma-separated with column 1 as the
        /// number and column 2 as the name. It maps each account into the new chart and splits off
        /// subaccounts. Results are de-duplicated and sorted by number.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
           
            var listeSachkonten = Faktoren.PrepareData(path, new[] { "," }, encoding);
            var zeile = 0;

            foreach (var arrsachkonto in listeSachkonten)
            {
                // One-based row counter passed to ErrorResult so the user can locate the failing
                // row.
                zeile++;
                var sachkonto = new Sachkonto();
                var unterkonto = new Unterkonto();

                try

                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.TypKonto = "S";
                    // The double round-trip drops leading zeros, for example "0480" becomes "480",
                    // so the chart lookup sees the plain number.
                    sachkonto.AltKonto = arrsachkonto[1].Replace("\"", "");

                    if (double.TryParse(sachkonto.AltKonto, out var value))
                    {
                        sachkonto.AltKonto = value.ToString();
                    }

                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // A result that is not numeric cannot be mapped. Without a chart change the
                    // account is listed as rejected, and with a chart change it is dropped
                    // silently. In both cases the row ends here.
                    if (!double.TryParse(sachkonto.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            continue;
                        }
                            

                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    // The same trimmed text serves as both short name and full name.
                    sachkonto.KURZBEZ = arrsachkonto[2].Replace("\"", "").TrimEnd();
                    sachkonto.BEZEICHNUNG = arrsachkonto[2].Replace("\"", "").TrimEnd();

                    // A dotted result carries a subaccount. For example, "1200.5" keeps 1200 as
                    // the account and records subaccount 5 with the name, and the general-ledger
                    // account itself is then left without text.
                    var array = sachkonto.KONTO.Split('.');

                    if (array.Length > 1)
                    {
                        sachkonto.KONTO = array[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, array[1], sachkonto.BEZEICHNUNG, array[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    // The number is widened to the new chart's digit count only when the main part
                    // is numeric.
                    if (double.TryParse(sachkonto.KONTO, out _))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                    // An Unterkonto is added only when the split above marked it as a subaccount.
                    if (unterkonto.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                }
                catch (Exception ex)
                {
                    // OK skips the failing row and continues. Any other answer aborts the whole
                    // list and also skips the dedup and sorting below.
                    if (sachkonto.ErrorResult(ex, zeile) == DialogResult.OK)
                        continue;

                    return;
                }
            }

            listeSachkonten.Clear();

            // Distinct relies on Sachkonto's equality. Sorting then uses the numeric value of
            // KONTO, so "900" comes before "1200".
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Subaccounts are sorted by account, then by subaccount number.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Reads the personal-account list, which is comma-separated. Column 1 is the type ("1" for
        /// debtor, anything else creditor), column 2 the number, column 3 onward the names and
        /// address. It maps and validates each number, attaches the collective account and shifts
        /// creditors into their range.
        /// </summary>
        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            var listePersonenkonten = Faktoren.PrepareData(path, new[] { "," }, encoding);

            var zeile = 0;
            foreach (var item in listePersonenkonten)
            {
                zeile++;
                var personenkonto = new Personenkonto();

                try

                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.TypKonto = item[1].Replace("\"", "");
                    personenkonto.AltKonto = item[2].Replace("\"", "");

                    if (double.TryParse(personenkonto.AltKonto, out var value))
                    {
                        personenkonto.AltKonto = value.ToString();
                    }

                    // Must see the unshifted number, because the 100000 creditor offset is added
                    // only after the range check.
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    // Unmappable numbers are listed as rejected only without a chart change, and
                    // are dropped in both cases.
                    if (!double.TryParse(personenkonto.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }

                        continue;
                    }


                    // Scales the account to the new digit count, for example 10001 × 10 = 100010.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The test runs on the scaled number before the creditor offset. The range
                    // spans the start of the debtor range to the end of the creditor range.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                        Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {

                        // OK lists the account as a hint and goes on. Any other answer stops the
                        // import and skips the sorting at the end.
                        if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        
                        return;
                    }


                    personenkonto.BEZEICHNUNG = item[3].Replace("\"", "").TrimEnd();
                    personenkonto.KURZBEZ = item[3].Replace("\"", "").TrimEnd();
                    personenkonto.BEZEICHNUNG2 = item[4].Replace("\"", "").TrimEnd();
                    personenkonto.BEZEICHNUNG3 = item[5].Replace("\"", "").TrimEnd();
                    personenkonto.STRASSE = item[8].Replace("\"", "").TrimEnd();
                    personenkonto.PLZ = item[9].Replace("\"", "").TrimEnd();
                    personenkonto.ORT = item[10].Replace("\"", "").TrimEnd();

                    // The key is normalised through long so it matches the form Verdichtungskonten
                    // stored. For example, AltKonto "012345" becomes key "12345".
                    string strAltkonto = string.Empty;

                    if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(personenkonto.AltKonto).ToString()))
                    {
                        strAltkonto = Dict_Verdichtung[Convert.ToInt64(personenkonto.AltKonto).ToString()];
                    }

                    personenkonto.VERDICHTKONTO = strAltkonto;
                    // The collective account is mapped like a general-ledger account, and is
                    // widened only if the mapping gives a non-empty value.
                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    // Debtors keep their mapped number. Creditors get 100000 added, for example
                    // 70001 becomes 170001, matching the offset the booking readers put on
                    // creditor accounts.
                    if (personenkonto.TypKonto == "1")
                    {
                        personenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {
                        personenkonto.TypKonto = "K";
                        personenkonto.KONTO = Convert.ToString(100000 + Convert.ToInt64(personenkonto.KONTO));
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }


                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, zeile) == DialogResult.OK)
                        continue;

                    return;
                }
            }

            listePersonenkonten.Clear();

            // Numeric sort so that creditor numbers of different lengths order correctly.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        /// <summary>
        /// Builds one booking per row of the cached fib CSV, which is semicolon-separated. The
        /// columns used are 1/2 for account type and number, 3 for booking date, 14/15/17 for
        /// document data, 24 for a marker that is "vortrag" on carry-forward rows, 25 for the
        /// amount, 36/37 for the counter account, 39/40 for cost centres and 41 for the text.
        /// </summary>
        private void Kontenblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var zeile = 0;

            // Returns the rows Verdichtungskonten already parsed, whatever path is passed now.
            var listeBuchungen = GetBuchungen(path);

            foreach (var Item in listeBuchungen)
            {
                zeile++;
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();

                try

                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.TypKonto = Item[1].Replace("\"", "");
                    buchung.AltKonto = Item[2].Replace("\"", "");

                    if (double.TryParse(buchung.AltKonto, out var value))
                    {
                        buchung.AltKonto = value.ToString();
                    }

                    // Account 9990 is skipped on carry-forward rows only, and its ordinary
                    // bookings are kept.
                    if (buchung.AltKonto == "9990" && Item[24].Replace("\"", "").ToLower() == "vortrag")
                    {
                        continue;
                    }

                    // Creditor accounts are shifted by 100000 before the skip check and mapping,
                    // matching the offset Personenkonten applies.
                    if (buchung.TypKonto.ToLower() == "kreditor")
                    {
                        buchung.AltKonto = Convert.ToString(100000 + Convert.ToInt64(buchung.AltKonto));
                    }

                    var blnSkipKonto = false;


                    // Numeric accounts are normalised through long so they match the skip keys
                    // written by Verdichtungskonten.
                    if (double.TryParse(buchung.AltKonto, out _))
                    {
                        blnSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        blnSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (blnSkipKonto)
                    {
                        continue; //Konto wurde als Skipkonto definiert
                    }

                    // Ermitteln_Konto sets Abgelehnt when the account cannot be mapped, and such
                    // bookings go to the hint list and are not imported.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.TypGegenkonto = Item[36].Replace("\"", "");
                    buchung.AltGegenkonto = Item[37].Replace("\"", "");
                    // Field 1 keeps the source counter account. Field 2 holds its mapped form, or
                    // for creditors the source number plus 100000, for example 70001 becomes
                    // "170001".
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                    buchung.BU_FREIESFELD2 =
                        kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);

                    if (buchung.TypGegenkonto.ToLower() == "kreditor")
                    {
                        buchung.BU_FREIESFELD2 = Convert.ToString(100000 + Convert.ToInt64(buchung.AltGegenkonto));
                    }

                    // The date text is parsed with the current culture for the calendar month and
                    // year, and a text that cannot be parsed throws into the row error handler.
                    buchung.BUCHUNGSDATUMTAG = Item[3].Replace("\"", "");
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = Item[14].Replace("\"", "");
                    buchung.BELEGNR2 = Item[15].Replace("\"", "");
                    buchung.BELEGDATUM = Item[17].Replace("\"", "");
                    // Checks the document date against the booking date before the amount is read.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BetragVorzeichen = Item[24].Replace("\"", "");
                    buchung.BETRAG = Convert.ToDouble(Item[25].Replace("\"", ""));

                    // Zero-amount rows are dropped.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    // Carry-forward rows use booking key 7 and the type-specific opening-balance
                    // account as counter account. Types other than sachkonto, debitor and kreditor
                    // set no counter account here.
                    if (buchung.BetragVorzeichen.ToLower() == "vortrag")
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BUCHUNGSSL = "7";

                        if (buchung.TypKonto.ToLower() == "sachkonto")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (buchung.TypKonto.ToLower() == "debitor")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (buchung.TypKonto.ToLower() == "kreditor")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                    }
                    else
                    {

                        // The sign picks the side. For example, -150 goes to BetragHaben as -150,
                        // and 150 goes to BetragSoll, both against the clearing account with key
                        // 4.
                        if (buchung.BETRAG < 0)
                        {
                            buchung.BetragHaben = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BetragSoll = buchung.BETRAG;
                        }

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }


                    // A cost centre of "0" means none. The result is then replaced by its mapping
                    // when Dict_Kost1/Dict_Kost2 has one.
                    buchung.KOST1 = Item[39].Replace("\"", "");

                    if (buchung.KOST1 == "0")
                    {
                        buchung.KOST1 = string.Empty;
                    }

                    buchung.KOST2 = Item[40].Replace("\"", "");

                    if (buchung.KOST2 == "0")
                    {
                        buchung.KOST2 = string.Empty;
                    }

                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                    {
                        buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                    }

                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                    {
                        buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                    }

                    // The counter-side cost centres copy the resolved values.
                    buchung.GKOST1 = buchung.KOST1;
                    buchung.GKOST2 = buchung.KOST2;
                    buchung.BUCHUNGSTEXT = Item[41].Replace("\"", "");
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // OK skips the failing row, and any other answer stops the booking import.
                    if (buchung.ErrorResult(ex, zeile) == DialogResult.OK)
                        continue;

                    return;
                }
            }
        }


        /// <summary>
        /// Summary mode. Each balance-list row, semicolon-separated, becomes up to three bookings:
        /// an opening balance from column 2, a debit total from column 5 and a credit total from
        /// column 6, each made only when non-zero. Column 0 is the account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            var liste = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var zeile = 0;

            foreach (var item in liste)
            {
                var saldo = new Saldo();
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                zeile++;
                // Always 0 here, so every generated booking goes into booking circle 0.
                var buKr = 0;
                var strAltKonto = string.Empty;
                var strNeuKonto = string.Empty;
                var strUKonto = string.Empty;

                try
                {
                    buchung.AltKonto = item[0].Replace("\"", "");

                    // Account 9990 is skipped in every row of the balance list.
                    if (buchung.AltKonto == "9990")
                    {
                        continue;
                    }

                    // Five-or-more-digit numbers starting with 6 are shifted by 100000, for
                    // example 60001 becomes 160001. The non-short-circuit & still evaluates both
                    // tests.
                    if (buchung.AltKonto.Length > 4 & buchung.AltKonto.StartsWith("6"))
                    {
                        buchung.AltKonto = Convert.ToString(Convert.ToInt64(buchung.AltKonto) + 100000);
                    }

                    // An empty account falls back to the clearing account number.
                    if (buchung.AltKonto == string.Empty)
                    {
                        buchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    else if (double.TryParse(buchung.AltKonto, out var value))
                    {
                        buchung.AltKonto = value.ToString();
                    }

                    var blnSkipKonto = false;


                    if (double.TryParse(buchung.AltKonto, out _))
                    {
                        blnSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        blnSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (blnSkipKonto)
                    {
                        continue; //Konto wurde als Skipkonto definiert
                    }

                    // The first Buchung serves only to map the account. Its results are kept below
                    // and copied into fresh Buchung objects for each amount.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    strAltKonto = buchung.AltKonto;
                    strNeuKonto = buchung.KONTO;
                    strUKonto = buchung.UKONTO_KONTO;

                    // Rows whose target is one of the three opening-balance accounts produce no
                    // bookings, because those accounts are the counter side of the opening
                    // entries.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                        buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                        buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }


                    // A non-numeric amount throws and is handled by the row error dialog.
                    saldo.EbSaldo = Convert.ToDouble(item[2].Replace("\"", ""));

                    if (saldo.EbSaldo != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buKr;
                        buchung.BUCHUNGSSL = "7";
                        buchung.AltKonto = strAltKonto;
                        buchung.KONTO = strNeuKonto;
                        buchung.UKONTO_KONTO = strUKonto;

                        // The counter account follows the number range. For example, with
                        // multiplier 1 and a general-ledger limit of 9999, account 1200 gives the
                        // general-ledger opening account. Scaled numbers inside the debtor range
                        // give the debtor one, and all others the creditor one.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <=
                            faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >=
                                 faktoren.Neu_Skr_Von_Debitoren &&
                                 Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <=
                                 faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        buchung.BETRAG = saldo.EbSaldo;
                        // Opening entries are always dated in the first month of the fiscal year.
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // For example, account 1200 in month 1 gets document number "1200_1".
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }


                    saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", ""));

                    if (saldo.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buKr;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = strAltKonto;
                        buchung.KONTO = strNeuKonto;
                        buchung.UKONTO_KONTO = strUKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkzSoll;

                        // The month comes from Saldo_LetzterMonat_WjMonat, which is given the new
                        // booking's current WjMonat.
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // Negated on reading and negated again for BETRAG, so the booking amount
                    // equals column 6 as written. For example, "250" gives JvkZHaben -250 and
                    // BETRAG 250.
                    saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "")) * -1;

                    if (saldo.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buKr;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = strAltKonto;
                        buchung.KONTO = strNeuKonto;
                        buchung.UKONTO_KONTO = strUKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkZHaben * -1;

                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // Reports on the Buchung current at the time of failure, which may be one of
                    // the freshly created ones.
                    if (buchung.ErrorResult(ex, zeile) == DialogResult.OK)
                        continue;

                    return;
                }
            }

            liste.Clear();
        }

        /// <summary>
        /// Reads the balance list into per-type balance records dated at the fiscal year end, with
        /// the clearing account as counter account. It uses the same 9990 skip and the same
        /// 6-prefix shift as Buchungen_Saldenliste, and classifies records by mapped account
        /// number.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listeSaldenliste = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var zeile = 0;

            foreach (var item in listeSaldenliste)
            {
                zeile++;

                var unterkonto = new Unterkonto();
                var saldo = new Saldo();

                try

                {
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.BuKr = 0;
                    saldo.AltKonto = item[0].Replace("\"", "");

                    if (saldo.AltKonto == "9990")
                    {
                        continue;
                    }

                    // For example, 61234 becomes 161234, so creditor balances land on the same
                    // numbers as creditor bookings.
                    if (saldo.AltKonto.Length > 4 & saldo.AltKonto.StartsWith("6"))
                    {
                        saldo.AltKonto = Convert.ToString(Convert.ToInt64(saldo.AltKonto) + 100000);
                    }

                    // Non-numeric accounts throw here and go to the row error dialog. The long
                    // round-trip also removes leading zeros before the chart lookup.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    saldo.BEZEICHNUNG = item[1].Replace("\"", "");

                    // Only the main account before a dot is kept, and the subaccount part is
                    // discarded for balances.
                    var fsArray = saldo.KONTO.Split('.');

                    if (fsArray.Length > 1)
                    {
                        saldo.KONTO = fsArray[0];
                    }

                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                    saldo.EbSaldo = Convert.ToDouble(item[2].Replace("\"", ""));

                    // The opening balance is split by sign. For example, -300 becomes EbHaben 300,
                    // and 300 becomes EbSoll 300.
                    if (saldo.EbSaldo < 0)
                    {
                        saldo.EbHaben = saldo.EbSaldo * -1;
                    }
                    else
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }

                    saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "")) * -1;
                    // The credit column is negated first. For example, column 5 "500" and column 6
                    // "-200" give JvkZHaben 200 and JahrBewegung 300.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // Passes the debit and credit totals for the last-month balance after both are
                    // read.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                    saldo.EndSaldo = Convert.ToDouble(item[7].Replace("\"", ""));

                    // Numbers below the debtor start are general-ledger accounts.
                    if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        saldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten &&
                             Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        // Debtor: above the general-ledger end and below the creditor start.
                        // Everything else, including gaps between ranges, is filed as a creditor.
                        saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row, and any other answer aborts and also skips the sorting
                    // below.
                    if (saldo.ErrorResult(ex, zeile) == DialogResult.OK)
                        continue;

                    return;
                }
            }

            listeSaldenliste.Clear();

            // All three lists are sorted by the numeric value of KONTO.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
