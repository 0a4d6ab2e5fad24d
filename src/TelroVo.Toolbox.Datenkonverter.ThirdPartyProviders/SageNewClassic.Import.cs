/*
 * Reads a Sage export folder of semicolon CSV files plus an index.xml into
 * ThirdPartyProvidersImport: column maps for the customer and supplier files, general ledger
 * accounts with sub accounts, balance lists and, through further readers, persons, postings and
 * open items. DatenEinlesen finds the files by name below Path_Import and then calls the readers
 * in a fixed order. Banken, Verdichtungskonten and Sachkonten fill the instance maps Dict_Bank1 to
 * Dict_Bank3, Dict_Verdichtung and Dict_Beschriftungen. DatenEinlesen clears these maps first, and
 * they stay filled for every later step; Saldenliste reads its labels from Dict_Beschriftungen, so
 * Sachkonten has to run before it. PersonenkontoAlt gives person account numbers the one key form
 * that the bank and collective-account maps and the balance lists share.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class SageNewClassic : IThirdPartyProvider
    {
        #region Daten_einlesen
        /// <summary>
        /// Picks the export files below Path_Import and reads them in the order the later readers
        /// need: field maps from index.xml, bank details, collective accounts and general ledger
        /// labels before the master data, then postings from the balance lists, balance lists and
        /// open items.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // An empty path means the file was not found or its option is off, and the reader for
            // that file is then skipped below.
            FileInfo fiZeitraum; string path_index = string.Empty; string path_banken = string.Empty;
            string path_sachkonten = string.Empty; string path_kunden = string.Empty; string path_lieferanten = string.Empty;
            string path_journal = string.Empty; string path_sachsusa = string.Empty; string path_debisusa = string.Empty;
            string path_kredsusa = string.Empty; string path_debiop = string.Empty; string path_kredop = string.Empty;

            // All subdirectories are searched; when several files match one pattern, the one
            // enumerated last wins, because each match overwrites the path.
            foreach (string sRow in Directory.EnumerateFiles(faktoren.Path_Import, "*.*", System.IO.SearchOption.AllDirectories))
            {
                fiZeitraum = new FileInfo(sRow);
                // sExt holds the whole lower-cased file name, not just the extension, so matching
                // ignores case.
                string sExt = fiZeitraum.Name.ToLower();

                // The balance-list, bank and journal patterns only have to be contained in the
                // name, so a name like "x_buchungsjournal.csv" matches. index.xml, the open-item
                // files, kunden.csv and lieferanten.csv must match exactly.
                if (sExt.Equals("index.xml")) { path_index = fiZeitraum.FullName; }
                else if (sExt.Contains("periodenumsaetzesachkonten.csv")) { path_sachsusa = fiZeitraum.FullName; }
                else if (sExt.Contains("periodenumsaetzedebitoren.csv")) { path_debisusa = fiZeitraum.FullName; }
                else if (sExt.Contains("periodenumsaetzekreditoren.csv")) { path_kredsusa = fiZeitraum.FullName; }
                else if (sExt.Contains("bankverbindungen.csv")) { path_banken = fiZeitraum.FullName; }
                else if (sExt.Contains("buchungsjournal.csv")) { path_journal = fiZeitraum.FullName; }
                else if (sExt.Contains("_sachkonten.csv")) { if (faktoren.Chk_Sachkonten) { path_sachkonten = fiZeitraum.FullName; } }
                else if (sExt.Equals("opdebitoren.csv")) { if (faktoren.Chk_OpListen) { path_debiop = fiZeitraum.FullName; } }
                else if (sExt.Equals("opkreditoren.csv")) { if (faktoren.Chk_OpListen) { path_kredop = fiZeitraum.FullName; } }
                else if (sExt.Equals("kunden.csv")) { if (faktoren.Chk_Debitoren) { path_kunden = fiZeitraum.FullName; } }
                else if (sExt.Equals("lieferanten.csv")) { if (faktoren.Chk_Kreditoren) { path_lieferanten = fiZeitraum.FullName; } }
            }

            // This is called even with an empty path, in which case both column maps are left
            // empty.
            DatenfelderErmitteln(thirdPartyProvidersImport, path_index);
            // A fresh map on every run, so that balances from an earlier import are never added to
            // the ones Saldenliste sums up now.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            // These maps belong to the instance and survive between runs; because every reader
            // keeps only the first entry per key, stale keys would otherwise hide the new data.
            Dict_Verdichtung.Clear();
            Dict_Beschriftungen.Clear();
            Dict_Bank1.Clear();
            Dict_Bank2.Clear();
            Dict_Bank3.Clear();

            // Bank details and collective accounts are looked up by Debitoren and Kreditoren, so
            // they are read first.
            if (!string.IsNullOrEmpty(path_banken))
            {
                Banken(path_banken, faktoren);
            }
            // The journal is read here only to find collective accounts; postings are built from
            // the balance lists further down.
            if (!string.IsNullOrEmpty(path_journal))
            {
                Verdichtungskonten(path_journal, faktoren);
            }
            if (!string.IsNullOrEmpty(path_sachkonten))
            {
                // Sachkonten runs before the balance lists because it fills Dict_Beschriftungen,
                // which Saldenliste uses for the account labels.
                Sachkonten(path_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kunden))
            {
                Debitoren(path_kunden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_lieferanten))
            {
                Kreditoren(path_lieferanten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // The postings are built from the period totals of the three balance lists.
            if (faktoren.Chk_Buchungen)
            {
                // With Chk_Buchungen the three balance lists are also turned into postings,
                // independently of whether Chk_Saldenlisten is set.
                if (!string.IsNullOrEmpty(path_sachsusa))
                {
                    Buchungen_SaldenlisteSachkonten(path_sachsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_debisusa))
                {
                    Buchungen_SaldenlisteDebitoren(path_debisusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_kredsusa))
                {
                    Buchungen_SaldenlisteKreditoren(path_kredsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // The balance lists read the same files a second time; only this step fills
            // Dict_Abgleich_Saldenliste and the ListeSalden lists.
            if (faktoren.Chk_Saldenlisten)
            {
                if (!string.IsNullOrEmpty(path_sachsusa))
                {
                    SaldenlisteSachkonten(path_sachsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_debisusa))
                {
                    SaldenlisteDebitoren(path_debisusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_kredsusa))
                {
                    SaldenlisteKreditoren(path_kredsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // The open-item paths are only set when Chk_OpListen is on, so no further option check
            // is needed here.
            if (!string.IsNullOrEmpty(path_debiop))
            {
                OffenePostenDebitoren(path_debiop, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kredop))
            {
                OffenePostenKreditoren(path_kredop, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        #endregion

        #region DatenfelderErmitteln
        /// <summary>
        /// Fills Dict_Debitoren and Dict_Kreditoren with the column positions that index.xml
        /// names for kunden.csv and lieferanten.csv. Without index.xml both maps stay empty.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, string pathIndexXml)
        {
            // Both maps are replaced on every call, so column positions from an earlier index.xml
            // never remain.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();

            if (string.IsNullOrEmpty(pathIndexXml)) { return; }

            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver, loading does not fetch external resources such as DTDs or entities
            // that the file refers to.
            xmlDoc.XmlResolver = null;
            try
            {
                xmlDoc.Load(pathIndexXml);
                // Selects every Table element at any depth below any Media element.
                foreach (XmlNode xmlN in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))
                {
                    // A table without a URL gives an empty string, which matches neither file
                    // name, so the table is skipped.
                    string url = (xmlN.SelectSingleNode("URL")?.InnerText ?? "").ToLower();
                    Dictionary<string, int> dict = null;
                    if (url.EndsWith("kunden.csv")) { dict = thirdPartyProvidersImport.Dict_Debitoren; }
                    else if (url.EndsWith("lieferanten.csv")) { dict = thirdPartyProvidersImport.Dict_Kreditoren; }
                    if (dict == null) { continue; }

                    XmlNode varLength = xmlN.SelectSingleNode("VariableLength");
                    if (varLength == null) { continue; }
                    // i is the column position and only counts children that have a Name and a new
                    // field name. Example: children A, one without Name, B, A give A=0 and B=1.
                    int i = 0;
                    foreach (XmlNode item in varLength.ChildNodes)
                    {
                        Datenfeld datenfeld = new Datenfeld();
                        XmlNode name = item.SelectSingleNode("Name");
                        if (name == null) { continue; }
                        datenfeld.Feld = name.InnerText;
                        // A repeated field name keeps its first position and does not advance the
                        // counter.
                        if (!dict.ContainsKey(datenfeld.Feld))
                        {
                            dict.Add(datenfeld.Feld, i);
                            i++;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A file that cannot be loaded or read only brings up a warning; whatever columns
                // were mapped before the error stay in the maps.
                MessageBox.Show(ex.Message, "index.xml", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        #endregion

        #region Personenkonto_Alt
        /// <summary>
        /// Old number of a person account as Debitoren and Kreditoren form it: leading zeros
        /// dropped, cut to Alt_Skr_Laenge_Personenkonten, prefix put in front when selected. The
        /// bank and collective-account maps are keyed by this number.
        /// </summary>
        private string PersonenkontoAlt(string konto, string praefix, Faktoren faktoren)
        {
            // Quotes are removed first, because the readers pass in raw CSV fields.
            string altKonto = konto.Replace("\"", "");
            // Parsing as a number drops leading zeros. A value that does not parse keeps its zeros
            // and is only cut to length.
            if (double.TryParse(altKonto, out double result))
            {
                altKonto = result.ToString();
            }
            // Substring throws when the number is shorter than the configured length, and each
            // caller treats that as a bad row. Example: "0001234567" with length 5 becomes
            // "1234567" and then "12345".
            altKonto = altKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
            if (faktoren.Praefix_Personen_Voranstellen)
            {
                // The prefix is put in front after cutting, so it does not count toward the
                // configured length.
                altKonto = praefix + altKonto;
            }
            return altKonto;
        }
        #endregion

        #region Banken
        /// <summary>
        /// Reads bankverbindungen.csv into Dict_Bank1 to Dict_Bank3. Column 0 marks a customer
        /// ("D") or supplier ("K") line, column 1 holds the account and column 2 the bank slot.
        /// The first line per account and slot is kept.
        /// </summary>
        private void Banken(string path, Faktoren faktoren)
        {
            // Skip(1) below drops the header row.
            List<string[]> data_Banken = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count = 0;

            foreach (string[] felder in data_Banken.Skip(1))
            {
                // count is the data row number without the header; it appears only in the error
                // message.
                count++;
                try
                {
                    string satzart = felder[0].Replace("\"", "");
                    string altKonto;
                    // Rows whose type is neither "D" nor "K" are skipped without a message.
                    if (satzart == "D")
                    {
                        altKonto = PersonenkontoAlt(felder[1], faktoren.Praefix_Debitor, faktoren);
                    }
                    else if (satzart == "K")
                    {
                        altKonto = PersonenkontoAlt(felder[1], faktoren.Praefix_Kreditor, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    Bankenstamm bank = new Bankenstamm();
                    // The fields are read from columns 3, 4, 5, 19 and 20, so a row with fewer
                    // than 21 fields throws and ends up in the dialog below.
                    bank.IBAN = felder[3].Replace("\"", "");
                    bank.SWIFT = felder[4].Replace("\"", "");
                    bank.BANKNAME = felder[5].Replace("\"", "");
                    bank.BLZ = felder[19].Replace("\"", "");
                    bank.BANKKONTO = felder[20].Replace("\"", "");

                    Dictionary<string, Bankenstamm> dict;
                    // A slot that is not a number throws into the dialog; numeric slots other than
                    // 1, 2 or 3 are skipped without a message.
                    switch (Convert.ToInt32(felder[2].Replace("\"", "")))
                    {
                        case 1: dict = Dict_Bank1; break;
                        case 2: dict = Dict_Bank2; break;
                        case 3: dict = Dict_Bank3; break;
                        default: continue;
                    }
                    if (!dict.ContainsKey(altKonto))
                    {
                        dict.Add(altKonto, bank);
                    }
                }
                catch (Exception ex)
                {
                    // OK goes on with the next row; Cancel stops reading the file, and the banks
                    // already stored are kept.
                    if (MessageBox.Show("Fehler bei Banknummer in Zeile: " + count + "\r\n" + ex.Message, "Hinweis Bankenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error) == DialogResult.OK)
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
        #endregion

        #region Verdichtungskonten
        /// <summary>
        /// Fills Dict_Verdichtung from the posting journal. Rows of one posting record (column
        /// 37) are taken together: a customer (type 1) or supplier (type 2) row in column 4/5 gets
        /// as collective account the general ledger row (type 3) of the same record with the same
        /// amount (column 12). The first collective account found per person account is kept.
        /// </summary>
        private void Verdichtungskonten(string pathVerdichtungskonten, Faktoren faktoren)
        {
            // The en-US culture makes "." the decimal separator for the amounts, whatever the
            // machine's regional settings are.
            System.Globalization.CultureInfo escapedEnUSCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> files = GetBuchungen(pathVerdichtungskonten);

            try
            {
                // Only data rows with more than 37 fields are used, since column 37 holds the
                // record key that the rows are grouped by.
                foreach (IGrouping<string, string[]> lines in files.Skip(1).Where(s => s.Length > 37).GroupBy(s => s[37].Replace("\"", "")))
                {
                    // A record without a general ledger row cannot give a collective account, so
                    // it is skipped as a whole.
                    List<string[]> sachzeilen = lines.Where(s => s[4].Replace("\"", "") == "3").ToList();
                    if (sachzeilen.Count == 0) { continue; }

                    foreach (var line in lines)
                    {
                        string typ = line[4].Replace("\"", "");
                        if (typ != "1" && typ != "2") { continue; }
                        try
                        {
                            string altKonto = PersonenkontoAlt(line[5], typ == "1" ? faktoren.Praefix_Debitor : faktoren.Praefix_Kreditor, faktoren);
                            // Once an account has a collective account, its rows in later records
                            // are skipped before their amount is parsed.
                            if (Dict_Verdichtung.ContainsKey(altKonto)) { continue; }

                            double betrag = Convert.ToDouble(line[12].Replace("\"", ""), escapedEnUSCulture);
                            foreach (var sachzeile in sachzeilen)
                            {
                                // The amounts must be exactly equal, sign included. Example: with
                                // lengths 5 and 4, a record with a type 1 row "0010001" for 119.00
                                // and type 3 rows "0001400" for 119.00 and "0008400" for 100.00
                                // maps 10001 to 1400.
                                if (Convert.ToDouble(sachzeile[12].Replace("\"", ""), escapedEnUSCulture) == betrag)
                                {
                                    string sachkonto = sachzeile[5].Replace("\"", "");
                                    if (double.TryParse(sachkonto, out double result))
                                    {
                                        sachkonto = result.ToString();
                                    }
                                    // The general ledger number is cut to the configured length;
                                    // if it is too short, Substring throws and the inner catch
                                    // skips the row.
                                    sachkonto = sachkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));
                                    Dict_Verdichtung.Add(altKonto, sachkonto);
                                    break;
                                }
                            }
                        }
                        catch (Exception)
                        {
                            // A row whose account or amount cannot be read gives no collective
                            // account; the journal row itself is not imported here.
                            continue;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors outside the per-row handling stop the whole scan with a message; the
                // entries already added stay in Dict_Verdichtung.
                MessageBox.Show(ex.Message, "pathVerdichtungskonten");
            }
        }
        #endregion

        #region Sachkonten
        /// <summary>
        /// Reads the general ledger accounts (*_sachkonten.csv: column 0 number, column 1 name)
        /// into ListeStammSachkonten and ListeStammUnterkonten, and keeps each label for the
        /// balance lists.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The first row is a header and is dropped by Skip(1) below.
            List<string[]> data_Sachkonten = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count = 0;

            foreach (string[] felder in data_Sachkonten.Skip(1))
            {
                count++;
                Sachkonto stammSachkonto = new Sachkonto();
                Unterkonto stammUnterkonto = new Unterkonto();

                try
                {
                    // Master data is dated to the start of the fiscal year.
                    stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The number is written as "S0001000"; quotes and the "S" are removed as in
                    // MandantenstammAusWirtschaftsjahr, and leading zeros are dropped.
                    stammSachkonto.AltKonto = felder[0].Replace("\"", "").Replace("S", "");
                    if (double.TryParse(stammSachkonto.AltKonto, out double result))
                    {
                        stammSachkonto.AltKonto = result.ToString();
                    }
                    // The number is cut to the configured general ledger length; if it is too
                    // short, Substring throws into the row error handling below.
                    stammSachkonto.AltKonto = stammSachkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));
                    // The old number is converted through the old chart, and the result may be a
                    // sub-account form such as "1400.1" or a text that is not a number.
                    stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // A result that is not a number is listed for notice and marked rejected only
                    // when no chart change is active; with a chart change it is dropped without
                    // notice.
                    if (!double.TryParse(stammSachkonto.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammSachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);
                        }
                        continue;
                    }

                    stammSachkonto.KURZBEZ = felder[1].Replace("\"", "");
                    stammSachkonto.BEZEICHNUNG = felder[1].Replace("\"", "");

                    // A result such as "1400.1" splits into account 1400 with empty labels and a
                    // sub account "1" that carries the label instead.
                    string[] _umwandeln = stammSachkonto.KONTO.Split('.');
                    if (_umwandeln.Length > 1)
                    {
                        stammSachkonto.KONTO = _umwandeln[0];
                        stammUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, _umwandeln[1], stammSachkonto.BEZEICHNUNG, _umwandeln[0]);
                        stammSachkonto.KURZBEZ = "";
                        stammSachkonto.BEZEICHNUNG = "";
                    }

                    // Number widening applies only to numeric account numbers.
                    if (double.TryParse(stammSachkonto.KONTO, out _))
                    {
                        stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                    }

                    stammSachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);

                    // The label is keyed by the new account number, before any sub-account split
                    // cleared it, so the balance lists still show it. When an account occurs more
                    // than once, the first label is kept.
                    if (!Dict_Beschriftungen.ContainsKey(stammSachkonto.KONTO))
                    {
                        Dict_Beschriftungen.Add(stammSachkonto.KONTO, felder[1].Replace("\"", ""));
                    }

                    // The sub account is added only when its SATZARTUKTO is "UK", which only the
                    // split above can lead to.
                    if (stammUnterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // When ErrorResult gives "OK", the row is skipped; otherwise the method
                    // returns at once, which also skips the sorting below.
                    if (stammSachkonto.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            data_Sachkonten.Clear();

            try
            {
                // The sort parses every KONTO as a whole number. If one fails, the warning is
                // shown and that list stays unsorted, as does the sub-account list if the first
                // sort already failed.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        #endregion

        #region Saldenliste SACHKONTEN und DEBITOREN
        /// <summary>
        /// Reads the general ledger balance list (periodenumsaetzesachkonten.csv) into
        /// ListeSaldenSachkonten. Same layout as the supplier list read by SaldenlisteKreditoren.
        /// </summary>
        private void SaldenlisteSachkonten(string pathSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Saldenliste appends to the list passed in. The sort afterwards needs every KONTO in
            // it to be a whole number, or Convert.ToInt64 throws.
            Saldenliste(pathSaldenlisteSachkonten, "S", faktoren, kontenrahmen_Alt, thirdPartyProvidersImport, thirdPartyProvidersImport.ListeSaldenSachkonten);
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the customer balance list (periodenumsaetzedebitoren.csv) into
        /// ListeSaldenDebitoren. Same layout as the supplier list read by SaldenlisteKreditoren.
        /// </summary>
        private void SaldenlisteDebitoren(string pathSaldenlisteDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The customer list is read the same way and then sorted by account number.
            Saldenliste(pathSaldenlisteDebitoren, "D", faktoren, kontenrahmen_Alt, thirdPartyProvidersImport, thirdPartyProvidersImport.ListeSaldenDebitoren);
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// One row per account: column 0 account, 5 "01" for rows left out, 6 currency (EUR
        /// only), 7-20 debit and 21-34 credit of periods 1 to 14, 35 opening balance. Periods 13
        /// and 14 go to period 12. Accounts that appear twice are summed into the first entry.
        /// </summary>
        private void Saldenliste(string path, string typKonto, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport, List<Saldo> listeSalden)
        {
            System.Globalization.CultureInfo escapedEnUSCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            int indexCounter = 0;

            // The file is read line by line with the class's encoding, not through PrepareData as
            // in the other readers.
            using (var streamReader = new StreamReader(path, encoding))
            {
                string readLine = streamReader.ReadLine();
                // Reading stops at the end of the file or at the first empty line, so any rows
                // after a blank line are not read.
                while (!string.IsNullOrEmpty(readLine))
                {
                    indexCounter += 1;
                    // The first line is the header; it is skipped by reading the next line before
                    // continuing.
                    if (indexCounter == 1)
                    {
                        readLine = streamReader.ReadLine();
                        continue;
                    }

                    Saldo saldo = new Saldo();
                    string[] spalten;
                    // Fields are split with quote handling first; a line with broken quotes is
                    // split again without it, and any quotes left in the fields are removed by the
                    // Replace calls below.
                    try
                    {
                        using (var reader = new StringReader(readLine))
                        using (var tfp = new TextFieldParser(reader))
                        {
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            spalten = tfp.ReadFields();
                        }
                    }
                    catch (Exception)
                    {
                        using (var reader = new StringReader(readLine))
                        using (var tfp = new TextFieldParser(reader))
                        {
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = false;
                            spalten = tfp.ReadFields();
                        }
                    }

                    try
                    {
                        // Balances are dated to the end of the fiscal year and booked against the
                        // configured clearing account.
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.TypKonto = typKonto;
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // The next line must be read before every continue, because the loop only
                        // tests readLine; without it the same line would be handled again forever.
                        if (spalten[5].Replace("\"", "") == "01" || spalten[6].Replace("\"", "") != "EUR")
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        if (typKonto == "S")
                        {
                            saldo.BuKr = 0;
                            saldo.AltKonto = spalten[0].Replace("\"", "");
                            if (Double.TryParse(saldo.AltKonto, out double result))
                            {
                                saldo.AltKonto = result.ToString();
                            }
                            // The number is cut to the general ledger length; if it is too short,
                            // Substring throws into the row error handling below.
                            saldo.AltKonto = saldo.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));
                            saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
                            // The sub-account part is cut off, so "1400.1" counts as 1400 and its
                            // amounts are summed into account 1400 by the duplicate handling
                            // below.
                            string[] tempKonto = saldo.KONTO.Split('.');
                            if (tempKonto.Length > 1)
                            {
                                saldo.KONTO = tempKonto[0];
                            }
                        }
                        else
                        {
                            // Person accounts take the PersonenkontoAlt key form and are converted
                            // as person accounts.
                            saldo.AltKonto = PersonenkontoAlt(spalten[0], faktoren.Praefix_Debitor, faktoren);
                            saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
                        }

                        // Number widening applies only to numeric account numbers.
                        if (Double.TryParse(saldo.KONTO, out _))
                        {
                            saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        }

                        // The amounts are parsed with the en-US culture, so "1234.50" is read as
                        // 1234.5.
                        saldo.Soll01 = Convert.ToDouble(spalten[7].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll02 = Convert.ToDouble(spalten[8].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll03 = Convert.ToDouble(spalten[9].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll04 = Convert.ToDouble(spalten[10].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll05 = Convert.ToDouble(spalten[11].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll06 = Convert.ToDouble(spalten[12].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll07 = Convert.ToDouble(spalten[13].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll08 = Convert.ToDouble(spalten[14].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll09 = Convert.ToDouble(spalten[15].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll10 = Convert.ToDouble(spalten[16].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll11 = Convert.ToDouble(spalten[17].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll12 = Convert.ToDouble(spalten[18].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll13 = Convert.ToDouble(spalten[19].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll14 = Convert.ToDouble(spalten[20].Replace("\"", ""), escapedEnUSCulture);
                        // Credit amounts are negated: a column value of -50.00 gives Haben01 = 50.
                        saldo.Haben01 = Convert.ToDouble(spalten[21].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben02 = Convert.ToDouble(spalten[22].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben03 = Convert.ToDouble(spalten[23].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben04 = Convert.ToDouble(spalten[24].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben05 = Convert.ToDouble(spalten[25].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben06 = Convert.ToDouble(spalten[26].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben07 = Convert.ToDouble(spalten[27].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben08 = Convert.ToDouble(spalten[28].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben09 = Convert.ToDouble(spalten[29].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben10 = Convert.ToDouble(spalten[30].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben11 = Convert.ToDouble(spalten[31].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben12 = Convert.ToDouble(spalten[32].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben13 = Convert.ToDouble(spalten[33].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben14 = Convert.ToDouble(spalten[34].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.EbSaldo = Convert.ToDouble(spalten[35].Replace("\"", ""), escapedEnUSCulture);

                        // The opening balance is split by sign. Example: -300 gives EbHaben 300
                        // and leaves EbSoll unset; 300 gives EbSoll 300.
                        if (saldo.EbSaldo < 0)
                        {
                            saldo.EbHaben = saldo.EbSaldo * -1;
                        }
                        else
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }

                        // die Monatsspalten 13 & 14 der SAGE dem Monat 12 zuweisen
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);
                        // Periods 13 and 14 are zeroed after being moved, so they are neither
                        // counted twice in the yearly totals nor carried into duplicate sums.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;

                        // Example: Soll01 100 and a credit column of -40, so Haben01 40, with an
                        // opening balance of 200 give JahrBewegung 60 and EndSaldo 260.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                        string kontobezeichnung = string.Empty;
                        // The label comes from Sachkonten and is looked up by the new account
                        // number; it stays empty when that file was not read or the account is not
                        // in it.
                        if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                        {
                            kontobezeichnung = Dict_Beschriftungen[saldo.KONTO];
                        }
                        saldo.BEZEICHNUNG = kontobezeichnung;

                        // Dictonary für die Überprüfung mit der ADT-Saldenliste füllen
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            // The first row for an account adds the Saldo object itself and its
                            // EndSaldo to the check map.
                            listeSalden.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            // This map is shared by all three balance lists and keyed only by the
                            // new account number; for a repeated row it holds the running total of
                            // EndSaldo.
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] += saldo.EndSaldo;

                            // A repeated row adds its amounts to the first entry. The label and
                            // the other fields of that entry stay as they were, and periods 13 and
                            // 14 are zero, so they are not summed.
                            Saldo saldo4Sum = listeSalden.Find(y => y.KONTO == saldo.KONTO);
                            if (saldo4Sum != null)
                            {
                                saldo4Sum.EbSoll += saldo.EbSoll;
                                saldo4Sum.EbHaben += saldo.EbHaben;
                                saldo4Sum.EbSaldo += saldo.EbSaldo;
                                saldo4Sum.JvkzSoll += saldo.JvkzSoll;
                                saldo4Sum.JvkZHaben += saldo.JvkZHaben;
                                saldo4Sum.JahrBewegung += saldo.JahrBewegung;
                                saldo4Sum.EndSaldo += saldo.EndSaldo;
                                saldo4Sum.Soll01 += saldo.Soll01; saldo4Sum.Haben01 += saldo.Haben01;
                                saldo4Sum.Soll02 += saldo.Soll02; saldo4Sum.Haben02 += saldo.Haben02;
                                saldo4Sum.Soll03 += saldo.Soll03; saldo4Sum.Haben03 += saldo.Haben03;
                                saldo4Sum.Soll04 += saldo.Soll04; saldo4Sum.Haben04 += saldo.Haben04;
                                saldo4Sum.Soll05 += saldo.Soll05; saldo4Sum.Haben05 += saldo.Haben05;
                                saldo4Sum.Soll06 += saldo.Soll06; saldo4Sum.Haben06 += saldo.Haben06;
                                saldo4Sum.Soll07 += saldo.Soll07; saldo4Sum.Haben07 += saldo.Haben07;
                                saldo4Sum.Soll08 += saldo.Soll08; saldo4Sum.Haben08 += saldo.Haben08;
                                saldo4Sum.Soll09 += saldo.Soll09; saldo4Sum.Haben09 += saldo.Haben09;
                                saldo4Sum.Soll10 += saldo.Soll10; saldo4Sum.Haben10 += saldo.Haben10;
                                saldo4Sum.Soll11 += saldo.Soll11; saldo4Sum.Haben11 += saldo.Haben11;
                                saldo4Sum.Soll12 += saldo.Soll12; saldo4Sum.Haben12 += saldo.Haben12;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // When ErrorResult gives "OK", the row is skipped and reading goes on;
                        // otherwise the method returns, keeping the rows already added.
                        if (saldo.ErrorResult(e, indexCounter).ToString() == "OK")
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }
                        else return;
                    }

                    // Moves on to the next line for the loop test.
                    readLine = streamReader.ReadLine();
                }
            }
        }
        #endregion
    }
}
