/*
 * Turns three fixed-width balance-list exports, for customers, suppliers and general-ledger
 * accounts, into Saldo entries on the import object. Each method takes a line through the same
 * path: a tab-separated parse with a quote-aware first try, then fixed columns cut from the first
 * field, the old account mapped through kontenrahmen_Alt and cut at its first dot, opening, yearly
 * and closing balances worked out, a label taken from dictKontenbeschriftungen, and the entry
 * added to its list. After the loop, each list is sorted by account number as Int64. The supplier
 * reader folds periods 13 to 15 into month 12, and the general-ledger reader skips blank lines
 * instead of stopping at them. ErrorResult's answer decides whether a failing entry is skipped or
 * the method returns at once, unsorted.
 */
using TelroVo.Toolbox.Common.Parameter;
using System;
using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class Schilling : IThirdPartyProvider
    {
        /// <summary>
        /// Reads a customer balance list; each entry's data lies in the first tab-separated field
        /// as fixed-width columns. The loop ends at end of file or at the first empty line, so
        /// anything after a blank line is never read.
        /// </summary>
        private void SaldenlisteDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Passed to ErrorResult so a failing entry can be reported.
            long lgZeile = 0;

            // Column offsets below count decoded characters, so the encoding property has to match
            // how the file was written, or characters shift within a column.
            using (StreamReader sr = new StreamReader(path, encoding))
            {
                string strLine = sr.ReadLine();
                // IsNullOrEmpty covers both end of file (null) and a blank line (""). The
                // general-ledger reader below handles these two cases separately.
                while (!string.IsNullOrEmpty(strLine))
                {
                    // Counted before parsing, so the first line reports 1, and lines that fail
                    // still advance the count.
                    lgZeile++;
                    // A fresh Saldo for each line means values left half set by a failed entry
                    // never carry over into the next one.
                    Saldo saldo = new Saldo();
                    // Declared outside the try so that both the quote-aware branch and the
                    // fallback can assign it before it is used below.
                    string[] fields;
                    StringReader stringReader;

                    // First pass honours quoted fields. If quote parsing throws on a line, the
                    // catch reparses it with quotes treated as plain text so the line is not lost.
                    try
                    {
                        // Each line gets its own parser, so ReadFields sees only this one line and
                        // a quoted field can never run on into the next line.
                        stringReader = new StringReader(strLine);
                        TextFieldParser parser = new TextFieldParser(stringReader);
                        // With a tab as the only delimiter, a tab inside the record would split
                        // it, and fields[0] would then be too short for the later Substring calls.
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        // Only the first record is read, which is the whole line here; fields[0]
                        // is the only element used below.
                        fields = parser.ReadFields();

                        // Disposed by hand rather than with using, so nothing more happens to
                        // these objects once parsing is finished.
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;

                    }
                    catch (Exception)
                    {
                        // This second ReadFields is outside the per-entry try below. If it also
                        // throws, the exception leaves the method, and the using block closes the
                        // file.
                        stringReader = new StringReader(strLine);
                        TextFieldParser parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        // With quote handling off, any double quotes stay in the field text. The
                        // Replace calls below strip them before the columns are cut.
                        parser.HasFieldsEnclosedInQuotes = false;
                        fields = parser.ReadFields();

                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    // Any failure below, such as a line too short for a Substring, a non-numeric
                    // account or an unparsable amount, skips this entry. ErrorResult decides
                    // whether reading goes on ("OK") or the method returns at once.
                    try
                    {
                        // Every balance is dated at the fiscal-year end and posted against the
                        // clearing account from the settings.
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        // Every entry carries the new client number from the factors, whatever the
                        // file holds.
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // Sets the account type for every entry in this list.
                        saldo.TypKonto = "D";
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // The old account number takes columns 0 to 7 after all double quotes are
                        // removed. Every later offset counts from that quote-free text.
                        saldo.AltKonto = fields[0].Replace("\"", "").Substring(0, 8).TrimEnd();
                        // Maps the old number to the new chart. The result may carry a dotted
                        // suffix, which is cut off below.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
                        // Split on an account without a dot returns a single element, so "12345"
                        // passes through unchanged.
                        char[] separator = { '.' };
                        string[] result = saldo.KONTO.Split(separator);
                        // Keeps only the part before the first dot, e.g. "12345.1" becomes
                        // "12345". That part must parse as Int64 in the next call, or the entry
                        // fails.
                        if (result.Length > 1)
                        {
                            // Only the first piece is kept, so "12.34.56" becomes "12".
                            saldo.KONTO = result[0];
                        }

                        // Convert.ToInt64 throws a FormatException for an empty or non-numeric
                        // account, for example when the mapping returns "". The entry then goes to
                        // the catch below.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                        saldo.EbSoll = Convert.ToDouble(fields[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(fields[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // Opening balance is debit minus credit, rounded to cents, e.g. 150.00 -
                        // 50.00 = 100.00.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        // For period n (1 to 15), the debit starts at 47 + 30*(n-1) and the credit
                        // 15 later. Period 1 is at 47/62 and period 15 at 467/482. The line must
                        // therefore be at least 496 characters long.
                        saldo.Soll01 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        // Each credit column lies 15 characters after its debit, here 47 + 15 =
                        // 62.
                        saldo.Haben01 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(62, 14).TrimEnd());
                        saldo.Soll02 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        saldo.Haben02 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(92, 14).TrimEnd());
                        saldo.Soll03 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        saldo.Haben03 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(122, 14).TrimEnd());
                        saldo.Soll04 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(152, 14).TrimEnd());

                        // Period 5 starts at 47 + 30*4 = 167, following the same 30-character
                        // step.
                        saldo.Soll05 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(182, 14).TrimEnd());
                        saldo.Soll06 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(212, 14).TrimEnd());
                        saldo.Soll07 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        saldo.Haben07 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(242, 14).TrimEnd());
                        saldo.Soll08 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(272, 14).TrimEnd());

                        // Period 9 debit at 47 + 30*8 = 287.
                        saldo.Soll09 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(302, 14).TrimEnd());
                        saldo.Soll10 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(332, 14).TrimEnd());
                        saldo.Soll11 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(362, 14).TrimEnd());
                        saldo.Soll12 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        saldo.Haben12 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(392, 14).TrimEnd());

                        // Periods 13 to 15 follow month 12 in the same layout. Period 13's debit
                        // sits at 47 + 30*12 = 407.
                        saldo.Soll13 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        saldo.Haben13 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(422, 14).TrimEnd());
                        saldo.Soll14 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(452, 14).TrimEnd());
                        // Period 15's credit ends at 482 + 14 = 496, the largest offset read. A
                        // shorter line fails on one of these last Substring calls and is skipped.
                        saldo.Soll15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        saldo.Haben15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(482, 14).TrimEnd());

                        // Yearly totals cover all fifteen periods, including the three after month
                        // 12.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                        // Rounded to cents after summing, so the small floating-point errors of
                        // fifteen double additions do not show.
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                        // Net movement of the year. For example, a debit of 50.00 against a credit
                        // of 30.00 gives 20.00.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        // Closing balance is the opening balance plus the year's movement, e.g.
                        // 100.00 + 50.00 - 30.00 = 120.00.
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // Accounts without an entry in the label dictionary get an empty label
                        // rather than failing.
                        string Text = string.Empty;
                        // The key is KONTO after the dot was cut off, so dictionary keys must be
                        // stored in that same form, or no label is found.
                        if (dictKontenbeschriftungen.ContainsKey(saldo.KONTO))
                        {
                            Text = dictKontenbeschriftungen[saldo.KONTO];
                        }
                        // Set from the dictionary only. Nothing from the file is used for the
                        // label.
                        saldo.BEZEICHNUNG = Text;


                        // Only fully parsed entries reach the list, so every KONTO in it already
                        // parsed as Int64.
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult's result is compared through ToString. "OK" falls through to
                        // read the next line, and any other answer returns at once, leaving the
                        // list unsorted.
                        if (saldo.ErrorResult(ex, lgZeile).ToString() == "OK")
                        {
                        }
                        else
                            return;
                    }

                    // Reached after both success and a skipped error. A blank line read here ends
                    // the loop.
                    strLine = sr.ReadLine();
                }
            }

            // Sorts numerically, so "900" comes before "10000". This is reached only when the loop
            // ran to its end without a return from the error branch.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Same layout as the customer list, but periods 13 to 15 are folded into month 12 before
        /// the totals are formed.
        /// </summary>
        private void SaldenlisteKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            long lgZeile = 0;

            // Opened with the same class-wide encoding as the other readers.
            using (StreamReader sr = new StreamReader(path, encoding))
            {
                string strLine = sr.ReadLine();
                // Stops at end of file or at the first blank line, as the customer reader does.
                while (!string.IsNullOrEmpty(strLine))
                {
                    // A new entry for each line, thrown away if parsing fails.
                    Saldo saldo = new Saldo();

                    string[] fields;
                    StringReader stringReader;

                    // The same two-step parse as the customer reader: quote-aware first, plain
                    // text if that throws.
                    try
                    {
                        stringReader = new StringReader(strLine);
                        TextFieldParser parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        fields = parser.ReadFields();

                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;

                    }
                    catch (Exception)
                    {
                        // A throw in this fallback is not caught per entry and leaves the method.
                        stringReader = new StringReader(strLine);
                        TextFieldParser parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        fields = parser.ReadFields();

                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    // Any failure from here on skips only this entry, unless ErrorResult says to
                    // stop.
                    try
                    {
                        // Dated at the fiscal-year end from the factors, like the other two lists.
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // "K" marks supplier accounts, just as "D" and "S" mark the other two
                        // lists.
                        saldo.TypKonto = "K";
                        // Uses the same clearing account as the customer and general-ledger lists.
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // Cut after double quotes are removed. An old account shorter than 8
                        // characters is padded in the file and trimmed here.
                        saldo.AltKonto = fields[0].Replace("\"", "").Substring(0, 8).TrimEnd();
                        // Personal-account mapping, the same as for customers.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
                        char[] separator = { '.' };
                        // A mapped account with a dot suffix is reduced to the part before the
                        // first dot.
                        string[] result = saldo.KONTO.Split(separator);
                        if (result.Length > 1)
                        {
                            saldo.KONTO = result[0];
                        }

                        // The number must parse as Int64 here and again in the final sort.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                        // Opening debit and credit use the same columns as in the customer list.
                        saldo.EbSoll = Convert.ToDouble(fields[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(fields[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // For example, 0.00 - 250.00 = -250.00, so a supplier credit balance comes
                        // out negative.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        // All fifteen periods are read even though 13 to 15 end up zero. A blank
                        // or unreadable later period still fails the entry.
                        saldo.Soll01 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        saldo.Haben01 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(62, 14).TrimEnd());
                        saldo.Soll02 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        saldo.Haben02 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(92, 14).TrimEnd());
                        saldo.Soll03 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        saldo.Haben03 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(122, 14).TrimEnd());
                        saldo.Soll04 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(152, 14).TrimEnd());

                        saldo.Soll05 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(182, 14).TrimEnd());
                        saldo.Soll06 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(212, 14).TrimEnd());
                        saldo.Soll07 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        saldo.Haben07 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(242, 14).TrimEnd());
                        saldo.Soll08 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(272, 14).TrimEnd());

                        saldo.Soll09 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(302, 14).TrimEnd());
                        saldo.Soll10 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(332, 14).TrimEnd());
                        saldo.Soll11 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(362, 14).TrimEnd());
                        saldo.Soll12 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        saldo.Haben12 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(392, 14).TrimEnd());

                        saldo.Soll13 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        saldo.Haben13 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(422, 14).TrimEnd());
                        saldo.Soll14 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(452, 14).TrimEnd());
                        saldo.Soll15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        // The supplier line must reach the full 496 characters. There is no
                        // fallback for the last column here, unlike in the general-ledger reader.
                        saldo.Haben15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(482, 14).TrimEnd());

                        // Moves periods 13 to 15 into month 12 and zeroes them. Yearly totals stay
                        // the same, but month 12 carries the extra periods. For example, 10 + 2 +
                        // 3 + 0 gives Soll12 = 15.
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                        // Zeroed after being added to month 12, so consumers of the entry see
                        // nothing in periods 13 to 15.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Soll15 = 0;

                        // Same folding on the credit side. It must run before the yearly totals,
                        // which now sum only months 1 to 12.
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                        // Order matters: Haben12 has to be summed before these three are cleared.
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;
                        saldo.Haben15 = 0;
                        // Summing to 12 is enough here, because periods 13 to 15 were zeroed just
                        // above.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                        // Only months 1 to 12 are summed, because 13 to 15 are now zero.
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                        // The result matches the customer-style sum over fifteen periods, apart
                        // from the extra rounding of month 12.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        // For example, an opening balance of -250.00 with a debit of 100.00 and a
                        // credit of 40.00 gives -190.00.
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // An empty label for accounts missing from the dictionary, as in the
                        // customer list.
                        string Text = string.Empty;
                        if (dictKontenbeschriftungen.ContainsKey(saldo.KONTO))
                        {
                            Text = dictKontenbeschriftungen[saldo.KONTO];
                        }
                        saldo.BEZEICHNUNG = Text;


                        // Only entries that got through all columns and sums are added.
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                    catch (Exception ex)
                    {
                        // The same error rule: "OK" reads on, and anything else returns without
                        // sorting.
                        if (saldo.ErrorResult(ex, lgZeile).ToString() == "OK")
                        {
                        }
                        else
                            return;
                    }

                    // A blank line read here ends the supplier loop.
                    strLine = sr.ReadLine();
                }
            }

            // Numeric sort by new account number, reached only when the file was read to its end.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the general-ledger balance list. Same column layout, but it uses the
        /// general-ledger account mapping and tolerates a missing last credit column.
        /// </summary>
        private void SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            long lgZeile = 0;

            // Opened with the same class-wide encoding as the other readers.
            using (StreamReader sr = new StreamReader(path, encoding))
            {
                string strLine = sr.ReadLine();
                // Ends only at end of file, so data after a blank line is still read.
                while (strLine != null)
                {
                    // Blank lines are skipped without a Saldo being created for them.
                    if (strLine.Length == 0)
                    {
                        // The next line has to be read before continue, or the loop would keep
                        // testing the same empty string.
                        strLine = sr.ReadLine();
                        continue;
                    }

                    // A fresh entry for each non-blank line.
                    Saldo saldo = new Saldo();

                    string[] fields;
                    StringReader stringReader;

                    // The same quote-aware parse with a fallback as in the other readers.
                    try
                    {
                        stringReader = new StringReader(strLine);
                        TextFieldParser parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        fields = parser.ReadFields();

                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;

                    }
                    catch (Exception)
                    {
                        // A throw in this fallback leaves the method rather than skipping the
                        // line.
                        stringReader = new StringReader(strLine);
                        TextFieldParser parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        fields = parser.ReadFields();

                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    // Per-entry error handling starts here.
                    try
                    {
                        // General-ledger balances use the same fiscal-year-end date.
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // The BuKr value is set to 0 only for general-ledger accounts.
                        saldo.BuKr = 0;
                        // "S" marks general-ledger accounts.
                        saldo.TypKonto = "S";
                        // The same clearing account as the personal-account lists.
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // The old account again takes the first 8 quote-free characters.
                        saldo.AltKonto = fields[0].Replace("\"", "").Substring(0, 8).TrimEnd();
                        // Uses the general-ledger mapping instead of the personal-account one.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
                        char[] separator = { '.' };
                        // A dot suffix from the general-ledger mapping is cut in the same way.
                        string[] result = saldo.KONTO.Split(separator);
                        if (result.Length > 1)
                        {
                            saldo.KONTO = result[0];
                        }

                        // A non-numeric mapped account throws here, and the entry is skipped.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                        saldo.EbSoll = Convert.ToDouble(fields[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(fields[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // Opening balance as debit minus credit, rounded to cents.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        // Period columns follow the same 30-character step as in the other lists.
                        saldo.Soll01 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        saldo.Haben01 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(62, 14).TrimEnd());
                        saldo.Soll02 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        saldo.Haben02 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(92, 14).TrimEnd());
                        saldo.Soll03 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        saldo.Haben03 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(122, 14).TrimEnd());
                        saldo.Soll04 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(152, 14).TrimEnd());

                        saldo.Soll05 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(182, 14).TrimEnd());
                        saldo.Soll06 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(212, 14).TrimEnd());
                        saldo.Soll07 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        saldo.Haben07 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(242, 14).TrimEnd());
                        saldo.Soll08 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(272, 14).TrimEnd());

                        saldo.Soll09 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(302, 14).TrimEnd());
                        saldo.Soll10 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(332, 14).TrimEnd());
                        saldo.Soll11 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(362, 14).TrimEnd());
                        saldo.Soll12 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        saldo.Haben12 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(392, 14).TrimEnd());

                        saldo.Soll13 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        saldo.Haben13 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(422, 14).TrimEnd());
                        saldo.Soll14 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(452, 14).TrimEnd());
                        // Every column up to and including this one is required. A line shorter
                        // than 481 characters fails the entry.
                        saldo.Soll15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        // The last credit column may be short or missing. Any failure here sets it
                        // to 0 instead of dropping the entry, so lines of 482 to 495 characters
                        // still import. All earlier columns still need the full width up to 481.
                        try
                        {
                            // A blank last column trims to "" and ends up as 0 here. A blank
                            // earlier column would drop the whole entry.
                            saldo.Haben15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(482, 14).TrimEnd());
                        }
                        catch (Exception)
                        {
                            // This default flows into JvkZHaben and EndSaldo like a real zero
                            // credit.
                            saldo.Haben15 = 0;
                        }

                        // Yearly totals include periods 13 to 15, unlike in the supplier list.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                        // All fifteen credit periods are summed, the defaulted Haben15 among them.
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        // Closing balance from opening balance plus yearly debit minus yearly
                        // credit, as in the customer list.
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        string Text = string.Empty;
                        // The key is the dot-stripped general-ledger number.
                        if (dictKontenbeschriftungen.ContainsKey(saldo.KONTO))
                        {
                            Text = dictKontenbeschriftungen[saldo.KONTO];
                        }
                        // An empty label when the account has no entry in the dictionary.
                        saldo.BEZEICHNUNG = Text;


                        // Added only after all columns and sums have succeeded.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    catch (Exception ex)
                    {
                        // "OK" moves on to the next line, and any other answer returns without
                        // sorting the list.
                        if (saldo.ErrorResult(ex, lgZeile).ToString() == "OK")
                        {
                        }
                        else
                            return;
                    }

                    // Blank lines read here are caught by the Length check at the top of the loop.
                    strLine = sr.ReadLine();
                }
            }

            // Numeric sort by account number. It is skipped if the error branch returned early.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }
    }
}
