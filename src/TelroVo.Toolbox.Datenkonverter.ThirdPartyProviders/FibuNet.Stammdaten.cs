/*
 * Reads semicolon-separated exports of account master data into the shared import object.
 * Verdichtungskonten builds a map from old account to Verdichtungskonto in Dict_Verdichtung and
 * fills the old chart's skip list. StammSachkonten, StammDebitoren and StammKreditoren turn rows
 * into Sachkonto and Personenkonto records, convert their numbers with the Kontenrahmen
 * converters, and append them to the lists on thirdPartyProvidersImport. Verdichtungskonten must
 * run before the two Personenkonto readers, because they look up each old account number in
 * Dict_Verdichtung. All three readers add the first label seen for each new account number to
 * Dict_Beschriftungen, so the order of calls decides which label wins on a clash.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {

        /// <summary>
        /// Reads raw lines itself instead of going through PrepareData: field 1 (zero-based) holds
        /// the old account and field 31 its Verdichtungskonto. Each call replaces the map and skip
        /// list from scratch.
        /// </summary>
        private void Verdichtungskonten(string pathVerdichtungskonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {

            List<string> Liste_Verdichtungskonten = new List<string>();
            // Uses the class-level encoding field, the same one the three readers pass to
            // PrepareData. The whole file is held in memory while the loop runs.
            Liste_Verdichtungskonten = File.ReadAllLines(pathVerdichtungskonten, encoding).ToList();

            // Both collections are cleared first, so entries from an earlier call never survive.
            // The old chart's skip list is rebuilt only from this file and the AltSv accounts
            // added after the loop.
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            string AltKonto;
            string AltVerdichtungsKonto;

            // number follows the foreach position, so Liste_Verdichtungskonten[number] is always
            // the same line as Zeile.
            int number = 0;
            foreach (string Zeile in Liste_Verdichtungskonten)
            {
                // Any exception on a line is swallowed, and number still advances below. A line
                // with fewer than 32 fields makes ElementAt throw, so it is skipped without notice
                // instead of stopping the whole file.
                try
                {
                    // Rows whose field 31 is "0" are ignored. An empty field is not "0", so such a
                    // row goes on with an empty Verdichtungskonto.
                    if (Liste_Verdichtungskonten[number].Split(';').ElementAt(31).Replace("\"", "") != "0")
                    {
                        AltKonto = Liste_Verdichtungskonten[number].Split(';').ElementAt(1).Replace("\"", "");
                        double KontoClean;
                        // Normalizes numeric text the same way the Personenkonto readers normalize
                        // AltKonto before their lookup, so the keys match. For example, "0815"
                        // parses to 815 and becomes "815". Non-numeric text stays as read.
                        if (double.TryParse(AltKonto, out KontoClean) == true)
                        {
                            AltKonto = KontoClean.ToString();
                        }
                        AltVerdichtungsKonto = Liste_Verdichtungskonten[number].Split(';').ElementAt(31).Replace("\"", "");

                        // Only Verdichtungskonten no longer than Alt_Skr_Laenge_Sachkonten are
                        // kept. With a length of 4, "1400" passes and "14000" drops the row from
                        // both collections. An empty value (length 0) passes, is stored as empty,
                        // and is later read as no Verdichtungskonto.
                        if (AltVerdichtungsKonto.Length <= faktoren.Alt_Skr_Laenge_Sachkonten)
                        {
                            // For a duplicate old account the first row wins the map entry. A
                            // later row's Verdichtungskonto still reaches the skip list below.
                            if (Dict_Verdichtung.ContainsKey(AltKonto) == false)
                            {
                                Dict_Verdichtung.Add(AltKonto, AltVerdichtungsKonto);
                            }

                            // Each Verdichtungskonto enters the skip list once, keyed by its text
                            // with the value 0.
                            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(AltVerdichtungsKonto) == false)
                            {
                                kontenrahmen_Alt.dictSkipkonten.Add(AltVerdichtungsKonto, 0);
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }

                number += 1;
            }

            // The loop adds the old chart's AltSv accounts under their Convert.ToString form:
            // seven Sachkonten fields, two Debitoren fields and two Kreditoren fields. Each check
            // skips a value the file or an earlier line already added, so Add never meets a
            // duplicate key.
            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren), 0);
            }

            if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2)) == false)
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2), 0);
            }

            // Only the local line list is emptied here. Dict_Verdichtung and the skip list keep
            // their contents for the readers that follow.
            Liste_Verdichtungskonten.Clear();
        }

        /// <summary>
        /// Columns are located by header names through Dict_Sachkonten. When a name is missing from
        /// the dictionary, that step is skipped and the field keeps its default on the new
        /// Sachkonto.
        /// </summary>
        private void StammSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            int Index;
            List<string[]> Zeilen;
            // PrepareData, a static method on Faktoren, returns each row already split on ";"
            // using the shared encoding.
            Zeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int number = 0;
            foreach (string[] values in Zeilen)
            {
                // number is counted before the try block, so ErrorResult gets the 1-based position
                // in Zeilen. Rows skipped by continue are included in that count.
                number += 1;

                // A fresh Sachkonto and Unterkonto are made for each row, so nothing carries over
                // from the previous row.
                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontotyp", out Index) == true)
                    {
                        Sachkonto.TypKonto = values[Index].Replace("\"", "");
                        // ToLower makes the type test case-insensitive, so "Sachkonto" and
                        // "SACHKONTO" both pass. Any other type ends the row.
                        if (Sachkonto.TypKonto.ToLower() != "sachkonto")
                        {
                            /// Zeile überspringen. Automatische Konten III, hier Debitoren/Kreditoren/Jahresübertrag/etc.
                            continue;
                        }
                    }

                    /// Da alle Informationen von Fibu.net aus führenden, mandanten übergreifenden, Zusammenführenden Datenbank kommen,
                    /// kann es sein, dass aus mehr als einem Mandanten Daten importiert werden sollen (um es general main-book zu kriegen). 
                    /// Programmseitig ergibt sich daraus die Notwendigkeit doppelter Einträge, wenn in mehr als einem Mandanten gleiche Konten
                    /// vorliegen. Das Flag 'Bebucht' verhindert, dass Sachkonten, die es nicht in der 'echten' Finanzbuchhaltung gibt, hier auftauchen.

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bebucht", out Index) == true)
                    {
                        // Only the text "true", in any casing, keeps the row. Values such as "1"
                        // or an empty field skip it.
                        if (values[Index].Replace("\"", "").ToLower() != "true")
                        {
                            /// Zeile überspringen. Sachkonten, die nicht 'bebucht' wurden.
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontonummer", out Index) == true)
                    {
                        Sachkonto.AltKonto = values[Index].Replace("\"", "");

                        double KontoClean;
                        if (double.TryParse(Sachkonto.AltKonto, out KontoClean) == true)
                        {
                            Sachkonto.AltKonto = KontoClean.ToString();
                        }

                        // Converts the normalized old number to the new chart. The result decides
                        // below whether the row is kept.
                        Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double KontoZahl;
                        // A non-numeric result is handled by KrWechselAktiv. When false, the
                        // account is marked Abgelehnt and listed in the static hint list, which is
                        // reached through the type and so collects across calls. When true, the
                        // row is dropped silently.
                        if (Double.TryParse(Sachkonto.KONTO, out KontoZahl) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out Index) == true)
                    {
                        Sachkonto.KURZBEZ = values[Index].Replace("\"", "");
                        Sachkonto.BEZEICHNUNG = values[Index].Replace("\"", "");

                        // The split on '.' happens only inside the Bezeichnung branch, so without
                        // that column a dotted number stays whole. For example, "1200.5" gives
                        // main account "1200" and sub-account part "5".
                        string[] Unterkonto_String = Sachkonto.KONTO.Split('.');

                        if (Unterkonto_String.Length > 1)
                        {
                            /// Zerlegung der Sachkonten, die ein Split-Konto-Trennzeichen beinhalten
                            /// Hier: Unterkontr bzw. Splittbuchung
                            Sachkonto.KONTO = Unterkonto_String[0];
                            // The description moves to the sub-account, together with the main
                            // account text. Mandant_Nummer_Neu must convert to Int64, or the row
                            // falls to the catch.
                            Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Unterkonto_String[1], Sachkonto.BEZEICHNUNG, Unterkonto_String[0]);
                            // The main account loses its labels. If "1200" is seen first here, its
                            // entry in Dict_Beschriftungen is empty.
                            Sachkonto.KURZBEZ = "";
                            Sachkonto.BEZEICHNUNG = "";
                        }
                    }

                    double KontoNumerisch;
                    // Only a numeric KONTO extends the Sachkonto number range.
                    if (Double.TryParse(Sachkonto.KONTO, out KontoNumerisch) == true)
                    {
                        /// Ermittle Min und Max Kontonummer der Sachkonten
                        Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);
                    // The row's Sachkonto is added in every case, but the Unterkonto only when its
                    // SATZARTUKTO is "UK".
                    if (Unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                    }

                    // The first label per account number wins. This dictionary is shared with the
                    // Debitoren and Kreditoren readers.
                    if (Dict_Beschriftungen.ContainsKey(Sachkonto.KONTO) == false)
                    {
                        Dict_Beschriftungen.Add(Sachkonto.KONTO, Sachkonto.KURZBEZ);
                    }

                }
                catch (Exception ex)
                {
                    // When ErrorResult reports "OK", the row is skipped. Any other answer leaves
                    // the method at once, so the sort below never runs and rows added so far stay
                    // in read order.
                    if (Sachkonto.ErrorResult(ex, number).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            Zeilen.Clear();

            // The sort is numeric: "900" comes before "1200", where a string sort would put "1200"
            // first. It covers the whole list, including entries added before this call. It sits
            // outside the try block, so any KONTO that is not integer text throws out of the
            // method.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            // Sub-accounts are sorted by their own KONTO under the same integer rule.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
        /// <summary>
        /// Reads Debitor rows by the column names in Dict_Debitoren. It depends on
        /// Verdichtungskonten having already filled Dict_Verdichtung.
        /// </summary>
        private void StammDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int Index;
            string AltVk;
            List<string[]> Zeilen;
            Zeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int number = 0;
            foreach (string[] values in Zeilen)
            {
                number += 1;

                Personenkonto Debitor = new Personenkonto();

                try
                {
                    Debitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Debitor.MANDANT = faktoren.Mandant_Nummer_Neu;

                    ///
                    /// 1.00 Kontonummer
                    /// 

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Debitorennummer", out Index) == true)
                    {
                        // The quotes are stripped and the number normalized exactly as in
                        // Verdichtungskonten, so the lookup further down can find the key.
                        Debitor.AltKonto = values[Index].Replace("\"", "");
                        double KontoClean;
                        if (double.TryParse(Debitor.AltKonto, out KontoClean) == true)
                        {
                            Debitor.AltKonto = KontoClean.ToString();
                        }

                        // Debitoren use the Personenkonten converter rather than the Sachkonten
                        // one.
                        Debitor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitor.AltKonto, faktoren.KrWechselAktiv);

                        double KontoZahl;
                        // Follows the same reject-or-drop rule as Sachkonten, but into
                        // Liste_Hinweis_Konten_Personenkonten, a static list shared with
                        // StammKreditoren.
                        if (Double.TryParse(Debitor.KONTO, out KontoZahl) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Debitor.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitor);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                        else
                        {
                            // Scales only when the multiplier is above 1. For example, 10001 × 10
                            // gives "100010". A converted number with a fraction makes
                            // Convert.ToInt64 throw, and the row goes to the catch.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                Debitor.KONTO = Convert.ToString(Convert.ToInt64(Debitor.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The bounds are inclusive. Outside them a dialog is shown: OK lists
                            // the Debitor, without setting Abgelehnt, and skips the row. Any other
                            // answer ends the whole reader before sorting.
                            if (Convert.ToInt64(Debitor.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Debitor.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (Debitor.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitor);
                                    continue;
                                }
                                return;
                            }
                        }
                    }
                    ///
                    /// 2.00 Bezeichnung
                    ///

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name1", out Index) == true)
                    {
                        // Quotes are removed and any semicolon left in the field becomes a space.
                        // Name1 fills both the short and the full label.
                        Debitor.KURZBEZ = values[Index].Replace("\"", "").Replace(";", " ");
                        Debitor.BEZEICHNUNG = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out Index) == true)
                    {
                        Debitor.BEZEICHNUNG2 = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse1", out Index) == true)
                    {
                        Debitor.STRASSE = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Plz", out Index) == true)
                    {
                        Debitor.PLZ = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out Index) == true)
                    {
                        Debitor.ORT = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Lkz", out Index) == true)
                    {
                        // LAND turns "DE" into "D". LandIsoCode is taken from the unreplaced text
                        // and only when it has at least two characters, so "DE" keeps "DE" there,
                        // and a one-letter code leaves LandIsoCode unset.
                        Debitor.LAND = values[Index].Replace("\"", "").Replace("DE", "D");
                        if (values[Index].Replace("\"", "").Length >= 2)
                        {
                        Debitor.LandIsoCode = values[Index].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefon", out Index) == true)
                    {
                        Debitor.TELEFON1 = values[Index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Fax", out Index) == true)
                    {
                        Debitor.TELEFAX = values[Index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out Index) == true)
                    {
                        Debitor.USTID = values[Index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Steuernummer", out Index) == true)
                    {
                        // Slashes are dropped, so "12/345/67890" becomes "1234567890".
                        Debitor.STEUERNUMMER = values[Index].Replace("\"", "").Replace("/", string.Empty);
                    }

                    ///
                    /// 3.80 Verdichtungskonto
                    /// 

                    AltVk = string.Empty;
                    // The lookup uses the normalized AltKonto. With no entry, AltVk stays empty,
                    // and so does VERDICHTKONTO.
                    if (Dict_Verdichtung.ContainsKey(Debitor.AltKonto) == true)
                    {
                        AltVk = Dict_Verdichtung[Debitor.AltKonto];
                    }
                    Debitor.VERDICHTKONTO = AltVk;

                    if (string.IsNullOrEmpty(Debitor.VERDICHTKONTO) == false)
                    {
                        // The Verdichtungskonto goes through the Sachkonten converter.
                        // Convert.ToInt64 then throws on non-integer output, which sends the row
                        // to the catch below.
                        Debitor.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Debitor.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        Debitor.VerdichtungskontoErweitern(Convert.ToInt64(Debitor.VERDICHTKONTO), faktoren);
                    }


                    // A Debitor is added only after every earlier step succeeded. Its number then
                    // competes for Dict_Beschriftungen with Sachkonten and Kreditoren.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitor);

                    if (Dict_Beschriftungen.ContainsKey(Debitor.KONTO) == false)
                    {
                        Dict_Beschriftungen.Add(Debitor.KONTO, Debitor.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // Same ErrorResult handling as in StammSachkonten: continue on "OK", otherwise
                    // leave the method without sorting.
                    if (Debitor.ErrorResult(ex, number).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            Zeilen.Clear();

            // Sorts numerically by the new number. Every KONTO in the list must be integer text,
            // or Convert.ToInt64 throws out of the method.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Mirrors StammDebitoren for Kreditor rows, using the names in Dict_Kreditoren and the
        /// Kreditoren number range.
        /// </summary>
        private void StammKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int Index;
            string AltVk;
            List<string[]> Zeilen;
            Zeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int number = 0;
            foreach (string[] values in Zeilen)
            {
                number += 1;

                Personenkonto Kreditor = new Personenkonto();

                try
                {
                    Kreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Kreditor.MANDANT = faktoren.Mandant_Nummer_Neu;

                    ///
                    /// 1.00 Kontonummer
                    /// 

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Kreditorennummer", out Index) == true)
                    {
                        // Uses the same normalization as Verdichtungskonten, so the
                        // Dict_Verdichtung lookup further down can match.
                        Kreditor.AltKonto = values[Index].Replace("\"", "");
                        double KontoClean;
                        if (double.TryParse(Kreditor.AltKonto, out KontoClean) == true)
                        {
                            Kreditor.AltKonto = KontoClean.ToString();
                        }

                        // Kreditoren also go through the Personenkonten converter.
                        Kreditor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Kreditor.AltKonto, faktoren.KrWechselAktiv);

                        double KontoZahl;
                        // A non-numeric result is listed as Abgelehnt in the shared Personenkonten
                        // hint list, or dropped when KrWechselAktiv is set.
                        if (Double.TryParse(Kreditor.KONTO, out KontoZahl) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Kreditor.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditor);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                        }
                        else
                        {
                            // Scales by the same Multiplikator_Personenkonten as Debitoren, but
                            // only when it is above 1.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                Kreditor.KONTO = Convert.ToString(Convert.ToInt64(Kreditor.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The inclusive Kreditoren bounds apply. OK in the dialog lists and
                            // skips the row, and any other answer ends the reader unsorted.
                            if (Convert.ToInt64(Kreditor.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Kreditor.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (Kreditor.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditor);
                                    continue;
                                }
                                return;
                            }
                        }
                    }

                    ///
                    /// 2.00 Bezeichnung
                    ///

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name1", out Index) == true)
                    {
                        // Name1 fills both labels, with quotes removed and semicolons turned into
                        // spaces.
                        Kreditor.KURZBEZ = values[Index].Replace("\"", "").Replace(";", " ");
                        Kreditor.BEZEICHNUNG = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out Index) == true)
                    {
                        Kreditor.BEZEICHNUNG2 = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse1", out Index) == true)
                    {
                        Kreditor.STRASSE = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Plz", out Index) == true)
                    {
                        Kreditor.PLZ = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out Index) == true)
                    {
                        Kreditor.ORT = values[Index].Replace("\"", "").Replace(";", " ");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Lkz", out Index) == true)
                    {
                        // As for Debitoren: "DE" becomes "D" in LAND, while LandIsoCode keeps the
                        // unreplaced code when it has two or more characters.
                        Kreditor.LAND = values[Index].Replace("\"", "").Replace("DE", "D");
                        if (values[Index].Replace("\"", "").Length >= 2)
                        {
                        Kreditor.LandIsoCode = values[Index].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefon", out Index) == true)
                    {
                        Kreditor.TELEFON1 = values[Index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Fax", out Index) == true)
                    {
                        Kreditor.TELEFAX = values[Index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out Index) == true)
                    {
                        Kreditor.USTID = values[Index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Steuernummer", out Index) == true)
                    {
                        // Slashes are removed from the tax number.
                        Kreditor.STEUERNUMMER = values[Index].Replace("\"", "").Replace("/", string.Empty);
                    }

                    ///
                    /// 3.80 Verdichtungskonto
                    /// 

                    AltVk = string.Empty;
                    // An empty result from this lookup means no Verdichtungskonto for this
                    // Kreditor.
                    if (Dict_Verdichtung.ContainsKey(Kreditor.AltKonto) == true)
                    {
                        AltVk = Dict_Verdichtung[Kreditor.AltKonto];
                    }
                    Kreditor.VERDICHTKONTO = AltVk;

                    if (string.IsNullOrEmpty(Kreditor.VERDICHTKONTO) == false)
                    {
                        // Converted as a Sachkonto, then used to extend the range. A non-integer
                        // value makes Convert.ToInt64 throw, and the row goes to the catch.
                        Kreditor.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Kreditor.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        Kreditor.VerdichtungskontoErweitern(Convert.ToInt64(Kreditor.VERDICHTKONTO), faktoren);
                    }

                    // Added only after all checks succeeded. The first label for the number wins
                    // in Dict_Beschriftungen.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Kreditor);

                    if (Dict_Beschriftungen.ContainsKey(Kreditor.KONTO) == false)
                    {
                        Dict_Beschriftungen.Add(Kreditor.KONTO, Kreditor.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // "OK" skips the row, and any other answer leaves the method before the sort.
                    if (Kreditor.ErrorResult(ex, number).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            Zeilen.Clear();

            // Numeric sort of the whole Kreditoren list. Every KONTO must be integer text for
            // Convert.ToInt64.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
    }
}
