/*
 * Turns delimited export files into person-account records. Verdichtungskonten reads a posting
 * file and fills Dict_Verdichtung, which maps each personal account to its compression account,
 * and also fills kontenrahmen_Alt.dictSkipkonten. Debitoren and Kreditoren then read master-data
 * files line by line. For each row they convert the old account number through kontenrahmen_Alt,
 * scale it, check its range and add a prefix, copy the name and address columns, attach the
 * compression account from Dict_Verdichtung, and store the record in the import lists and in
 * Dict_Beschriftungen. Because of that lookup, Verdichtungskonten must run before the other two
 * for compression accounts to be found. Each reader first tries tab-separated with quotes, then
 * tab without quotes, then semicolon-separated.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {
        /// <summary>
        /// Builds Debitoren records from pathDebitoren into
        /// thirdPartyProvidersImport.ListeStammDebitoren. It accepts three column layouts: a
        /// 29-column row, a row whose column 2 is numeric, and a row whose account sits in column
        /// 1.
        /// </summary>
        private void Debitoren(string pathDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // buchzeile counts every physical line, blank ones included, so after its increment it
            // is the 1-based line number that ErrorResult reports.
            long buchzeile = 0;
            using (StreamReader sr = new StreamReader(pathDebitoren, System.Text.Encoding.UTF8))
            {
                // The loop ends only at end of file, so blank lines in the middle do not stop the
                // import.
                string line = sr.ReadLine();
                while (line != null)
                {
                    if (string.IsNullOrEmpty(line))
                    {
                        // Blank lines are skipped but still counted, which keeps buchzeile aligned
                        // with the file's real line numbers.
                        buchzeile += 1;
                        line = sr.ReadLine();
                        continue;
                    }
                    else if (buchzeile <= 7)
                    {
                        buchzeile += 1;
                        line = sr.ReadLine();
                        continue;
                    }
                    else
                    {
                        buchzeile += 1;
                    }
                    // A fresh record is created per line before parsing, so the catch at the end
                    // always has an instance to call ErrorResult on.
                    Personenkonto konto = new Personenkonto();
                    string[] Felder;
                    StringReader srr;
                    // First attempt is tab-separated with quoted fields. A badly quoted field
                    // makes ReadFields throw, and the catch reparses the same line with quotes
                    // treated as ordinary characters.
                    try
                    {
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { "\t" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    catch (Exception)
                    {
                        // Fallback parse: quotes stay inside the values, which is why every column
                        // below is read through Replace("\"", "").
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { "\t" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = false;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    // A single field means the line held no tab, so it is reparsed as
                    // semicolon-separated with quotes; both formats then use the same column
                    // positions.
                    if (Felder.Length == 1)
                    {
                        Felder = null;
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    try
                    {
                        #region Initialer Satz
                        // Posting date and client number come from faktoren and are set before any
                        // skip test, so records later put on the hint list also carry them.
                        konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        konto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion Initialer Satz
                        #region Satzübergreifende Einstellungen
                        // Rows without fields, or whose column 1 is not an integer after quote
                        // stripping, are skipped without a message.
                        if (Felder == null) { line = sr.ReadLine(); continue; }
                        long i;
                        if (!long.TryParse(Felder[1].Replace("\"", ""), out i)) { line = sr.ReadLine(); continue; }
                        #endregion Satzübergreifende Einstellungen
                        #region Satzaufbau für Auftraggeber aus D
                        // 29-column layout: the old account is in column 2 and the address columns
                        // follow as assigned below.
                        if (Felder.Length == 29)
                        {
                            // Accounts below 2000 are skipped. This Convert.ToInt64 reads the raw
                            // field, so a value still in quotes throws and is handled by
                            // ErrorResult in the catch.
                            if (Convert.ToInt64(Felder[2]) < 2000) { line = sr.ReadLine(); continue; }
                            #region Felderzuweisung
                            konto.AltKonto = Felder[2].Replace("\"", "");
                            double AltKonto;
                            // Parsing through double and back drops leading zeros, e.g. "0012345"
                            // becomes "12345", so the value lines up with the zero-stripped keys
                            // that Verdichtungskonten writes.
                            if (double.TryParse(konto.AltKonto, out AltKonto))
                            {
                                konto.AltKonto = AltKonto.ToString();
                            }
                            // If the converted account is not numeric and KrWechselAktiv is false,
                            // the record is flagged Abgelehnt and added to the static hint list.
                            // With KrWechselAktiv true it is dropped silently.
                            konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(konto.AltKonto, faktoren.KrWechselAktiv);
                            double Konto;
                            if (!double.TryParse(konto.KONTO, out Konto))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    konto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                    line = sr.ReadLine();
                                    continue;
                                }
                                if (faktoren.KrWechselAktiv) { line = sr.ReadLine(); continue; }
                            }
                            // Multiplikator_Personenkonten lengthens the account, e.g. 12345 times
                            // 10 gives 123450; a factor of 1 or less leaves it unchanged.
                            if (faktoren.Multiplikator_Personenkonten > 1) { konto.KONTO = Convert.ToString(Convert.ToInt64(konto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                            // The scaled number must lie inclusively between Neu_Skr_Von_Debitoren
                            // and Neu_Skr_Bis_Debitoren. Error_Multiplizieren asks the user: OK
                            // puts the record on the hint list and continues; any other answer
                            // returns at once, so ListeStammDebitoren is neither deduplicated nor
                            // sorted.
                            if (Convert.ToInt64(konto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(konto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (konto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                    line = sr.ReadLine();
                                    continue;
                                }
                                return;
                            }
                            // The prefix is added as text after the range check, so the check sees
                            // the bare number. The final sort parses KONTO as long, so the prefix
                            // has to keep it numeric.
                            konto.KONTO = faktoren.Praefix_Debitor + konto.KONTO;
                            // KURZBEZ and BEZEICHNUNG both take column 3.
                            konto.KURZBEZ = Felder[3].Replace("\"", "");
                            konto.BEZEICHNUNG = Felder[3].Replace("\"", "");
                            konto.BEZEICHNUNG2 = Felder[4].Replace("\"", "");
                            konto.STEUERNUMMER = Felder[5].Replace("\"", "");
                            konto.USTID = Felder[7].Replace("\"", "");
                            konto.STRASSE = Felder[9].Replace("\"", "");
                            konto.ORT = Felder[10].Replace("\"", "");
                            konto.PLZ = Felder[14].Replace("\"", "");
                            konto.POSTFACH = Felder[15].Replace("\"", "");
                            konto.LAND = Felder[13].Replace("\"", "");
                            // A two-letter country code keeps its original form in LandIsoCode,
                            // while LAND turns "DE" into "D" (e.g. "DE" gives LAND "D" and
                            // LandIsoCode "DE"). Other two-letter codes stay the same in both
                            // fields, and longer values are stored only in LAND.
                            if (Felder[13].Replace("\"", "").Length == 2)
                            {
                                konto.LAND = konto.LAND.Replace("DE", "D");
                                konto.LandIsoCode = Felder[13].Replace("\"", "");
                            }
                            #endregion Felderzuweisung
                        }
                        #endregion Satzaufbau für Auftraggeber aus D
                        else
                        {
                            #region Verdichtungskonto im 3. Feld? - Satzaufbau für Auftraggeber
                            long Abweichung;
                            // For rows that are not 29 columns wide, a numeric column 2 means the
                            // same column mapping as the 29-column layout.
                            if (long.TryParse(Felder[2].Replace("\"", ""), out Abweichung))
                            {
                                // The same below-2000 skip as above, again applied to the raw
                                // field.
                                if (Convert.ToInt64(Felder[2]) < 2000) { line = sr.ReadLine(); continue; }
                                #region Felderzuweisung
                                konto.AltKonto = Felder[2].Replace("\"", "");
                                double AltKonto;
                                if (double.TryParse(konto.AltKonto, out AltKonto))
                                {
                                    konto.AltKonto = AltKonto.ToString();
                                }
                                konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(konto.AltKonto, faktoren.KrWechselAktiv);
                                double Konto;
                                if (!double.TryParse(konto.KONTO, out Konto))
                                {
                                    if (!faktoren.KrWechselAktiv)
                                    {
                                        konto.Abgelehnt = true;
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                    if (faktoren.KrWechselAktiv) { line = sr.ReadLine(); continue; }
                                }
                                if (faktoren.Multiplikator_Personenkonten > 1) { konto.KONTO = Convert.ToString(Convert.ToInt64(konto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                                if (Convert.ToInt64(konto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(konto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    if (konto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                    return;
                                }
                                konto.KONTO = faktoren.Praefix_Debitor + konto.KONTO;
                                konto.KURZBEZ = Felder[3].Replace("\"", "");
                                konto.BEZEICHNUNG = Felder[3].Replace("\"", "");
                                konto.BEZEICHNUNG2 = Felder[4].Replace("\"", "");
                                konto.STEUERNUMMER = Felder[5].Replace("\"", "");
                                konto.USTID = Felder[7].Replace("\"", "");
                                konto.STRASSE = Felder[9].Replace("\"", "");
                                konto.ORT = Felder[10].Replace("\"", "");
                                konto.PLZ = Felder[14].Replace("\"", "");
                                konto.POSTFACH = Felder[15].Replace("\"", "");
                                konto.LAND = Felder[13].Replace("\"", "");
                                if (Felder[13].Replace("\"", "").Length == 2)
                                {
                                    konto.LAND = konto.LAND.Replace("DE", "D");
                                    konto.LandIsoCode = Felder[13].Replace("\"", "");
                                }
                                #endregion Felderzuweisung
                            }
                            #endregion Verdichtungskonto im 3. Feld? - Satzaufbau für Auftraggeber
                            #region Ansonsten: Verdichtungskonto im 2. Feld - Satzaufbau für Auftraggeber
                            else
                            {
                                // Otherwise the account is in column 1. Names, tax number and VAT
                                // id move one column to the left, postcode comes from 12 and
                                // country from 16, and no PO box is read.
                                if (!long.TryParse(Felder[1].Replace("\"", ""), out Abweichung)) { line = sr.ReadLine(); continue; }
                                if (Convert.ToInt64(Felder[1]) < 2000) { line = sr.ReadLine(); continue; }
                                #region Felderzuweisung
                                konto.AltKonto = Felder[1].Replace("\"", "");
                                double AltKonto;
                                if (double.TryParse(konto.AltKonto, out AltKonto))
                                {
                                    konto.AltKonto = AltKonto.ToString();
                                }
                                konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(konto.AltKonto, faktoren.KrWechselAktiv);
                                double Konto;
                                if (!double.TryParse(konto.KONTO, out Konto))
                                {
                                    if (!faktoren.KrWechselAktiv)
                                    {
                                        konto.Abgelehnt = true;
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                    if (faktoren.KrWechselAktiv) { line = sr.ReadLine(); continue; }
                                }
                                if (faktoren.Multiplikator_Personenkonten > 1) { konto.KONTO = Convert.ToString(Convert.ToInt64(konto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                                if (Convert.ToInt64(konto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(konto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    if (konto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                    return;
                                }
                                konto.KONTO = faktoren.Praefix_Debitor + konto.KONTO;
                                konto.KURZBEZ = Felder[2].Replace("\"", "");
                                konto.BEZEICHNUNG = Felder[2].Replace("\"", "");
                                konto.BEZEICHNUNG2 = Felder[3].Replace("\"", "");
                                konto.STEUERNUMMER = Felder[4].Replace("\"", "");
                                konto.USTID = Felder[6].Replace("\"", "");
                                konto.STRASSE = Felder[9].Replace("\"", "");
                                konto.ORT = Felder[10].Replace("\"", "");
                                konto.PLZ = Felder[12].Replace("\"", "");
                                konto.LAND = Felder[16].Replace("\"", "");
                                if (Felder[16].Replace("\"", "").Length == 2)
                                {
                                    konto.LAND = konto.LAND.Replace("DE", "D");
                                    konto.LandIsoCode = Felder[16].Replace("\"", "");
                                }
                                #endregion Felderzuweisung
                            }
                            #endregion Ansonsten: Verdichtungskonto im 2. Feld - Satzaufbau für Auftraggeber
                        }
                        // Marks the record as a Debitor record; Kreditoren sets "K" instead.
                        konto.TypKonto = "D";

                        #region Verdichtung
                        // The key test converts AltKonto through long, matching the zero-stripped
                        // keys of Dict_Verdichtung. Only entries added before this call are found;
                        // with no match VERDICHTKONTO stays empty.
                        string strVerdichtungskonto = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(konto.AltKonto).ToString()))
                        {
                            strVerdichtungskonto = Dict_Verdichtung[konto.AltKonto];
                        }
                        konto.VERDICHTKONTO = strVerdichtungskonto;
                        // The compression account goes through the ledger-account converter, not
                        // the personal-account one. VerdichtungskontoErweitern runs only for a
                        // non-empty result; a non-numeric result throws and goes to the catch.
                        konto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(konto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        if (!string.IsNullOrEmpty(konto.VERDICHTKONTO))
                        {
                            konto.VerdichtungskontoErweitern(Convert.ToInt64(konto.VERDICHTKONTO), faktoren);
                        }
                        #endregion Verdichtung
                        // When KONTO values repeat, Dict_Beschriftungen keeps the label of the
                        // first record, while every record still enters the list.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(konto);
                        if (!Dict_Beschriftungen.ContainsKey(konto.KONTO))
                        {
                            Dict_Beschriftungen.Add(konto.KONTO, konto.KURZBEZ);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any exception while mapping a row goes to ErrorResult with the line
                        // number. "OK" moves on to the next line; any other answer abandons the
                        // method and skips the dedupe and sort.
                        if (konto.ErrorResult(ex, buchzeile).ToString() == "OK") { line = sr.ReadLine(); continue; }
                        else { return; }
                    }
                    line = sr.ReadLine();
                }
            }
            // Duplicates are removed with Distinct, then the list is sorted numerically by KONTO.
            // A non-numeric KONTO would throw here, outside the per-line catch.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads and parses exactly as Debitoren, but with a single layout: the account is in
        /// column 2, checked against the Neu_Skr_Von_Kreditoren and Neu_Skr_Bis_Kreditoren range
        /// and prefixed with Praefix_Kreditor.
        /// </summary>
        private void Kreditoren(string pathKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The line counter works as in Debitoren: every physical line counts, and it serves as
            // the 1-based line number for ErrorResult.
            long buchzeile = 0;

            using (StreamReader sr = new StreamReader(pathKreditoren, System.Text.Encoding.UTF8))
            {
                string line = sr.ReadLine();
                while (line != null)
                {
                    if (string.IsNullOrEmpty(line))
                    {
                        buchzeile += 1;
                        line = sr.ReadLine();
                        continue;
                    }
                    else if (buchzeile <= 7)
                    {
                        // The first eight physical lines are skipped, exactly as in Debitoren.
                        buchzeile += 1;
                        line = sr.ReadLine();
                        continue;
                    }
                    else
                    {
                        buchzeile += 1;
                    }
                    Personenkonto konto = new Personenkonto();
                    string[] Felder;
                    StringReader srr;
                    // The same three-step parse: tab with quotes, tab without quotes, then
                    // semicolon when only one field results.
                    try
                    {
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { "\t" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    catch (Exception)
                    {
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { "\t" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = false;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    if (Felder.Length == 1)
                    {
                        Felder = null;
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    try
                    {
                        #region Initialer Satz
                        konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        konto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion Initialer Satz
                        #region Satzübergreifende Einstellungen
                        if (Felder == null) { line = sr.ReadLine(); continue; }
                        long i;
                        // The integer test is made on column 2, the account column itself, instead
                        // of column 1.
                        if (!long.TryParse(Felder[2].Replace("\"", ""), out i)) { line = sr.ReadLine(); continue; }
                        #endregion Satzübergreifende Einstellungen

                        // Accounts below 2000 are skipped; the raw field is converted, so a quoted
                        // value throws into the catch.
                        if (Convert.ToInt64(Felder[2]) < 2000) { line = sr.ReadLine(); continue; }

                        #region Felderzuweisung
                        konto.AltKonto = Felder[2].Replace("\"", "");
                        double AltKonto;
                        // Parsing through double drops leading zeros, as in Debitoren, keeping
                        // AltKonto aligned with the Dict_Verdichtung keys.
                        if (double.TryParse(konto.AltKonto, out AltKonto))
                        {
                            konto.AltKonto = AltKonto.ToString();
                        }
                        konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(konto.AltKonto, faktoren.KrWechselAktiv);
                        double Konto;
                        // A non-numeric conversion result is rejected onto the hint list, or
                        // silently dropped when KrWechselAktiv is true.
                        if (!double.TryParse(konto.KONTO, out Konto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                konto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                line = sr.ReadLine();
                                continue;
                            }
                            if (faktoren.KrWechselAktiv) { line = sr.ReadLine(); continue; }
                        }
                        // Scaling example: 70001 with multiplier 10 becomes 700010, and that value
                        // is what the Kreditoren range check sees.
                        if (faktoren.Multiplikator_Personenkonten > 1) { konto.KONTO = Convert.ToString(Convert.ToInt64(konto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                        if (Convert.ToInt64(konto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(konto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            // OK lists the record as a hint and continues; any other answer ends
                            // the method without the final dedupe and sort.
                            if (konto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(konto);
                                line = sr.ReadLine();
                                continue;
                            }
                            return;
                        }
                        konto.KONTO = faktoren.Praefix_Kreditor + konto.KONTO;
                        // Kreditor columns: names 3 and 4, street 8, city 9, country 12, postcode
                        // 13, PO box 14, PO box postcode 16, BRANCHE 29. A row with fewer than 30
                        // columns throws at Felder[29] and reaches ErrorResult. Tax number and VAT
                        // id are not read.
                        konto.KURZBEZ = Felder[3].Replace("\"", "");
                        konto.BEZEICHNUNG = Felder[3].Replace("\"", "");
                        konto.BEZEICHNUNG2 = Felder[4].Replace("\"", "");
                        konto.ORT = Felder[9].Replace("\"", "");
                        konto.PLZ = Felder[13].Replace("\"", "");
                        konto.POSTFACH = Felder[14].Replace("\"", "");
                        konto.LAND = Felder[12].Replace("\"", "").Replace("\"", "");
                        if (Felder[12].Replace("\"", "").Length == 2)
                        {
                            konto.LAND = konto.LAND.Replace("DE", "D");
                            konto.LandIsoCode = Felder[12].Replace("\"", "");
                        }
                        konto.PLZPOSTFACH = Felder[16].Replace("\"", "");
                        konto.BRANCHE = Felder[29].Replace("\"", "");
                        konto.STRASSE = Felder[8].Replace("\"", "");
                        #endregion Felderzuweisung

                        // Marks the record as a Kreditor record.
                        konto.TypKonto = "K";

                        #region Verdichtung
                        // The compression account is looked up and converted exactly as in
                        // Debitoren, so it also depends on Verdichtungskonten having run first.
                        string strVerdichtungskonto = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(konto.AltKonto).ToString()))
                        {
                            strVerdichtungskonto = Dict_Verdichtung[konto.AltKonto];
                        }
                        konto.VERDICHTKONTO = strVerdichtungskonto;
                        konto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(konto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        if (!string.IsNullOrEmpty(konto.VERDICHTKONTO))
                        {
                            konto.VerdichtungskontoErweitern(Convert.ToInt64(konto.VERDICHTKONTO), faktoren);
                        }
                        #endregion Verdichtung
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(konto);
                        if (!Dict_Beschriftungen.ContainsKey(konto.KONTO))
                        {
                            Dict_Beschriftungen.Add(konto.KONTO, konto.KURZBEZ);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors are handled as in Debitoren: "OK" continues with the next line,
                        // anything else returns without dedupe or sort.
                        if (konto.ErrorResult(ex, buchzeile).ToString() == "OK") { line = sr.ReadLine(); continue; }
                        else { return; }
                    }
                    line = sr.ReadLine();
                }
            }
            // Deduplicated, then ordered numerically by KONTO; a non-numeric KONTO throws here.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Scans the posting file to map each personal account to its compression account in
        /// Dict_Verdichtung, and rebuilds kontenrahmen_Alt.dictSkipkonten from the compression
        /// accounts it finds plus ten fixed ones.
        /// </summary>
        private void Verdichtungskonten(string pathBuchungenSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // dictSkipkonten is emptied before the scan, while Dict_Verdichtung is not, so
            // mappings from an earlier call remain and take precedence over new ones.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            long buchzeile = 0;
            using (StreamReader sr = new StreamReader(pathBuchungenSachkonten, System.Text.Encoding.UTF8))
            {
                string line = sr.ReadLine();
                // Unlike Debitoren and Kreditoren, this loop stops at the first blank line, not
                // only at end of file.
                while (!(string.IsNullOrEmpty(line)))
                {
                    // The first eight lines are skipped; a blank line there also ends the loop.
                    if (buchzeile <= 7) { buchzeile += 1; line = sr.ReadLine(); continue; }
                    buchzeile += 1;
                    Buchung satz = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    string[] Felder;
                    StringReader srr;
                    // The same three-step parse as the other readers.
                    try
                    {
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { "\t" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    catch (Exception)
                    {
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { "\t" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = false;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }

                    if (Felder.Length == 1)
                    {
                        Felder = null;
                        srr = new StringReader(line);
                        TextFieldParser Parser = new TextFieldParser(srr);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        Felder = Parser.ReadFields();
                        Parser.Dispose();
                        srr.Dispose();
                        srr = null;
                    }
                    try
                    {
                        // Reads Debitor from column 23, Kreditor from 22 and the compression
                        // account from 69. A row with fewer than 70 columns throws and is skipped
                        // silently by the catch.
                        string Personenkonto = string.Empty;
                        string Debitor = Felder[23].Replace("\"", "");
                        string Kreditor = Felder[22].Replace("\"", "");
                        string Verdichtung = Felder[69].Replace("\"", "");


                        // Debitor wins when both columns are filled. Both values go through long
                        // to drop leading zeros, e.g. "0000012345" becomes "12345", which matches
                        // the keys Debitoren and Kreditoren look up. An empty or non-numeric
                        // compression column throws, so the row is skipped.
                        if (!string.IsNullOrEmpty(Debitor))
                        {
                            Personenkonto = Convert.ToInt64(Debitor).ToString();
                            Verdichtung = Convert.ToInt64(Verdichtung).ToString();
                        }
                        else if (!string.IsNullOrEmpty(Kreditor))
                        {
                            Personenkonto = Convert.ToInt64(Kreditor).ToString();
                            Verdichtung = Convert.ToInt64(Verdichtung).ToString();
                        }

                        if (!string.IsNullOrEmpty(Personenkonto))
                        {
                            // Only the first mapping per personal account is kept; later rows
                            // naming a different compression account for it are ignored.
                            if (!Dict_Verdichtung.ContainsKey(Personenkonto))
                            {
                                Dict_Verdichtung.Add(Personenkonto, Verdichtung);
                            }
                            // Each compression account that is referenced is also recorded in
                            // dictSkipkonten with the value 0.
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Verdichtung))
                            {
                                kontenrahmen_Alt.dictSkipkonten.Add(Verdichtung, 0);
                            }
                        }

                    }
                    catch (Exception)
                    {
                        // Any failure in a row is ignored without asking the user, unlike the
                        // ErrorResult prompt in Debitoren and Kreditoren.
                        line = sr.ReadLine();
                        continue;
                    }
                    line = sr.ReadLine();
                }
            }
            // Adds accounts 9000 to 9009 scaled by Multiplikator_Sachkonten, e.g. a multiplier of
            // 10 gives "90000" through "90090". The ContainsKey checks stop a key that is already
            // present from making Add throw.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9000 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9000 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9001 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9001 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9002 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9002 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9003 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9003 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9004 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9004 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9005 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9005 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9006 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9006 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9007 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9007 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9008 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9008 * faktoren.Multiplikator_Sachkonten), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9009 * faktoren.Multiplikator_Sachkonten))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9009 * faktoren.Multiplikator_Sachkonten), 0); }
        }
    }
}
