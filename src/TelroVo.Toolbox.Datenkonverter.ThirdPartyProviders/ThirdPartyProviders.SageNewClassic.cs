/*
 * Converts one semicolon-separated supplier balance list into opening and monthly bookings with
 * new account numbers. Lines come from a StreamReader and are split by a TextFieldParser. Each
 * data line is filtered, mapped to a new account through
 * Buchung.Ermitteln_Konto_Eindeutig_Personenkonten and kontenrahmen_Alt, and turned into a Saldo
 * that holds the period values and sums. From that Saldo, fresh Buchung objects are appended to
 * thirdPartyProvidersImport.ListeBuchung, which is only added to here and never cleared. Account
 * lengths, prefixes, counter accounts and the date of each fiscal month all come from faktoren, so
 * it must be filled before the call. A row that throws goes to its Saldo's ErrorResult, whose
 * answer decides whether reading continues.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class SageNewClassic : IThirdPartyProvider
    {
        #region Buchungen_SaldenlisteKreditoren
        /// <summary>
        /// Reads the supplier balance list at pathSaldenlisteKreditoren in the member encoding and
        /// appends bookings to thirdPartyProvidersImport.ListeBuchung. Each used row gives one
        /// opening booking and up to two bookings per month. A row is skipped for "01" in column 5,
        /// a currency other than EUR, an excluded old account, or a mapping onto one of the
        /// Neu_Skr_Sv_ accounts.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(string pathSaldenlisteKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Fixed culture for the amount columns, so the result does not depend on the machine's
            // regional settings.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");
            // Zero means the header has not been read yet, and the loop uses that to skip it. The
            // value is handed to ErrorResult with a failing row, so the first data line reports 2.
            int zwschnr_csv = 0;

            // StreamReader with an explicit encoding still lets a byte order mark at the start of
            // the file choose the encoding. The reader is closed when the loop ends, whether
            // through the end of the file, an empty line, or the break after a failed ErrorResult.
            using (StreamReader sr = new StreamReader(pathSaldenlisteKreditoren, encoding))
            {
                // Priming read of the header. An empty file gives null here, so the loop never
                // runs and nothing is added.
                string line = sr.ReadLine();
                // Reading stops at the end of the file or at the first empty line, and lines after
                // an empty one are never read. A file with only a header line gives no bookings.
                while (!String.IsNullOrEmpty(line))
                {
                    // The first line is the header and is skipped without parsing.
                    if (zwschnr_csv == 0)
                    {
                        zwschnr_csv++;
                        line = sr.ReadLine();
                    }
                    else
                    {
                        // The counter rises before any check, so skipped and failing rows still
                        // count. The number therefore stays equal to the line number in the file.
                        zwschnr_csv++;
                        // A fresh Saldo for every row means no value from the previous row carries
                        // over. The same object reports the row through ErrorResult if anything
                        // below throws.
                        Saldo saldo = new Saldo();
                        // This first Buchung only serves the account mapping. Every booking
                        // written later is a new object.
                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();
                        // wj is never changed, so every booking from this list gets BUCHUNGSKREIS
                        // 0.
                        int wj = 0;
                        // These are reset to empty on every row, so a row that fails before the
                        // mapping never reuses the previous row's account values.
                        string altKonto_Temp = string.Empty;
                        string konto_Temp = string.Empty;
                        string ukonto_temp = string.Empty;
                        // These are declared outside the try so the catch can assign them again
                        // for the second reading.
                        string[] split;
                        StringReader sread;
                        TextFieldParser csvParser; 

                        // Fields are first read with quote handling. A line whose quotes do not
                        // match throws, and the catch reads it again with quotes as ordinary
                        // characters. A ';' inside quotes then splits the field and shifts all
                        // later columns.
                        try
                        {
                            // The line is wrapped in its own reader, so ReadFields sees exactly
                            // one record and returns the fields of this line only.
                            sread = new StringReader(line);
                            csvParser = new TextFieldParser(sread);
                            // The semicolon is the only delimiter. Commas stay inside field
                            // values, which is why an amount such as "1,234.56" arrives as one
                            // field.
                            csvParser.Delimiters = new string[] { ";" };
                            csvParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;

                            // With quote handling on, a quoted "a;b" stays one field and its
                            // enclosing quotes are removed.
                            csvParser.HasFieldsEnclosedInQuotes = true;
                            // An improperly closed quoted field makes ReadFields throw
                            // MalformedLineException, which sends the line to the catch.
                            split = csvParser.ReadFields();
                            csvParser.Dispose();
                            sread.Dispose();
                            sread = null;
                        }
                        catch
                        {
                            // The second reading starts from a new reader over the same line. It
                            // sits outside any try, so an exception thrown here leaves the method
                            // and ends the whole read.
                            sread = new StringReader(line);
                            csvParser = new TextFieldParser(sread);
                            csvParser.Delimiters = new string[] { ";" };
                            csvParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                            csvParser.HasFieldsEnclosedInQuotes = false;
                            split = csvParser.ReadFields();
                            csvParser.Dispose();
                            sread.Dispose();
                            sread = null;
                        }

                        // Every field is stripped of '"' before use, because the second reading
                        // keeps quotes in the values. Fields up to index 35 are read, so a row
                        // needs at least 36 fields. Fewer fields throw, and the row goes to
                        // ErrorResult.
                        try
                        {
                            // Rows with "01" in column 5 are skipped. The match is exact after the
                            // quotes are removed, so "1" is kept.
                            if (split[5].Replace("\"", "") == "01")
                            {
                                // Every skip reads the next line before continue, because the loop
                                // condition tests line. Without this read, the same line would be
                                // handled again on the next pass.
                                line = sr.ReadLine();
                                continue;
                            }

                            // Only rows whose currency column is exactly "EUR" are used, and case
                            // must match.
                            if (split[6].Replace("\"", "") != "EUR")
                            {
                                // A row in another currency is dropped without trace. It is
                                // neither reported nor passed to ErrorResult.
                                line = sr.ReadLine();
                                continue;
                            }
                            // AltKonto starts as the raw first column with quotes removed. The
                            // steps below rewrite it in place, so afterwards it no longer holds
                            // the file value.
                            buchung.AltKonto = split[0].Replace("\"", "");

                            // A numeric account number is rewritten through double, which drops
                            // leading zeros, so "0070001" becomes "70001". This runs before the
                            // length cut below, so the cut counts significant digits rather than
                            // zeros. The parse uses the current culture.
                            if (double.TryParse(buchung.AltKonto, out double zahl))
                            {
                                // A value that does not parse, such as "K0070", keeps its leading
                                // characters and is cut as it stands.
                                buchung.AltKonto = zahl.ToString();
                            }
                            // Keeps the first Alt_Skr_Laenge_Personenkonten characters, so
                            // "7000123" with length 5 gives "70001". A value shorter than that
                            // length throws, and the row is passed to ErrorResult.
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                            // This is kept for the range check of the opening booking, which falls
                            // back to it when the prefixed value is not a whole number.
                            string altKontoOhnePraefix = buchung.AltKonto;
                            // The prefix is added after the cut, so it does not count toward the
                            // configured length.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                // Example: prefix "K" and "70001" give "K70001". The exclusion
                                // lookup and the mapping then both see the prefixed value.
                                buchung.AltKonto = faktoren.Praefix_Kreditor + buchung.AltKonto;
                            }

                            // A numeric account is normalised through Int64 before the exclusion
                            // lookup, so leading zeros, including a zero prefix, do not change the
                            // key: "070001" is looked up as "70001". A non-numeric account is
                            // looked up as it stands.
                            bool skip = false;
                            // A value that passes the double parse but not Convert.ToInt64, such
                            // as one with a fractional part, throws inside this branch. The row
                            // then goes to ErrorResult.
                            if (double.TryParse(buchung.AltKonto, out double numAltKonto))
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                // A value with a letter prefix such as "K70001" is looked up with
                                // the prefix, so an exclusion entry has to include the prefix to
                                // match.
                                skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }
                            if (skip)
                            {
                                // Excluded accounts are dropped silently. Unlike rejected
                                // mappings, they are not collected for the report.
                                line = sr.ReadLine();
                                continue;
                            }


                            // The mapping runs on this buchung, whose AltKonto is now final, and
                            // its return value becomes KONTO through ToString. Abgelehnt and
                            // UKONTO_KONTO are read from this same object afterwards, so they
                            // reflect whatever the mapping left there.
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // A rejected mapping is collected for the report and gets no bookings.
                            if (buchung.Abgelehnt)
                            {
                                // The whole mapping object is collected, so the report sees the
                                // prefixed AltKonto and the KONTO the mapping returned.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                line = sr.ReadLine();
                                continue;
                            }

                            // buchung is replaced by a new object for every booking below, so the
                            // mapped account values are saved here first.
                            altKonto_Temp = buchung.AltKonto;
                            konto_Temp = buchung.KONTO;
                            ukonto_temp = buchung.UKONTO_KONTO;


                            // These three accounts are the GEGENKONTO choices of the opening
                            // booking further down. A row mapped onto one of them is skipped, so
                            // no booking ends up with the same account on both sides. The
                            // comparison is between strings, so KONTO must match the ToString form
                            // of the configured number exactly.
                            if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                            {
                                // This skip happens after the mapping, so
                                // Ermitteln_Konto_Eindeutig_Personenkonten has already run for the
                                // row even though it yields no bookings.
                                line = sr.ReadLine();
                                continue;
                            }


                            // Amounts are read with en-US rules, whatever the machine culture.
                            // "1,234.56" gives 1234.56, while "1234,56" gives 123456. An empty
                            // amount field throws, and the row goes to ErrorResult.
                            saldo.Soll01 = Convert.ToDouble(split[7].Replace("\"", ""), culture);
                            // A debit period n is read from split[n + 6], so period 2 comes from
                            // split[8] and period 14 from split[20].
                            saldo.Soll02 = Convert.ToDouble(split[8].Replace("\"", ""), culture);
                            saldo.Soll03 = Convert.ToDouble(split[9].Replace("\"", ""), culture);
                            saldo.Soll04 = Convert.ToDouble(split[10].Replace("\"", ""), culture);
                            saldo.Soll05 = Convert.ToDouble(split[11].Replace("\"", ""), culture);
                            saldo.Soll06 = Convert.ToDouble(split[12].Replace("\"", ""), culture);
                            saldo.Soll07 = Convert.ToDouble(split[13].Replace("\"", ""), culture);
                            saldo.Soll08 = Convert.ToDouble(split[14].Replace("\"", ""), culture);
                            saldo.Soll09 = Convert.ToDouble(split[15].Replace("\"", ""), culture);
                            saldo.Soll10 = Convert.ToDouble(split[16].Replace("\"", ""), culture);
                            saldo.Soll11 = Convert.ToDouble(split[17].Replace("\"", ""), culture);
                            saldo.Soll12 = Convert.ToDouble(split[18].Replace("\"", ""), culture);
                            saldo.Soll13 = Convert.ToDouble(split[19].Replace("\"", ""), culture);
                            saldo.Soll14 = Convert.ToDouble(split[20].Replace("\"", ""), culture);
                            // Credit columns are negated on reading, so a credit stored as -40.00
                            // in the file becomes +40.00 here. The Haben bookings below negate it
                            // once more, so their BETRAG carries the file value again, -40.00.
                            saldo.Haben01 = Convert.ToDouble(split[21].Replace("\"", ""), culture) * -1;
                            // A credit period n is read from split[n + 20], so period 1 comes from
                            // split[21] and period 14 from split[34].
                            saldo.Haben02 = Convert.ToDouble(split[22].Replace("\"", ""), culture) * -1;
                            saldo.Haben03 = Convert.ToDouble(split[23].Replace("\"", ""), culture) * -1;
                            saldo.Haben04 = Convert.ToDouble(split[24].Replace("\"", ""), culture) * -1;
                            saldo.Haben05 = Convert.ToDouble(split[25].Replace("\"", ""), culture) * -1;
                            saldo.Haben06 = Convert.ToDouble(split[26].Replace("\"", ""), culture) * -1;
                            saldo.Haben07 = Convert.ToDouble(split[27].Replace("\"", ""), culture) * -1;
                            saldo.Haben08 = Convert.ToDouble(split[28].Replace("\"", ""), culture) * -1;
                            saldo.Haben09 = Convert.ToDouble(split[29].Replace("\"", ""), culture) * -1;
                            saldo.Haben10 = Convert.ToDouble(split[30].Replace("\"", ""), culture) * -1;
                            saldo.Haben11 = Convert.ToDouble(split[31].Replace("\"", ""), culture) * -1;
                            saldo.Haben12 = Convert.ToDouble(split[32].Replace("\"", ""), culture) * -1;
                            saldo.Haben13 = Convert.ToDouble(split[33].Replace("\"", ""), culture) * -1;
                            saldo.Haben14 = Convert.ToDouble(split[34].Replace("\"", ""), culture) * -1;
                            // The opening balance is taken signed and is not negated, unlike the
                            // credit columns. Its sign alone chooses EbSoll or EbHaben.
                            saldo.EbSaldo = Convert.ToDouble(split[35].Replace("\"", ""), culture);

                            // A negative opening balance becomes a positive EbHaben, so -250.00
                            // gives EbHaben 250.00. Zero and positive values go to EbSoll.
                            if (saldo.EbSaldo < 0)
                            {
                                saldo.EbHaben = saldo.EbSaldo * -1;
                            }
                            else
                            {
                                // A zero EbSaldo lands here, so EbSoll becomes 0. Only one of
                                // EbSoll and EbHaben is assigned per row.
                                saldo.EbSoll = saldo.EbSaldo;
                            }

                            // Periods 13 and 14 are added into period 12 and then set to zero, so
                            // they are booked in month 12 and never counted twice. Example: 10.00
                            // + 2.50 + 0.10 gives Soll12 = 12.60. This has to run before the
                            // yearly sums, which add only periods 1 to 12.
                            saldo.Soll12 = Math.Round((saldo.Soll12 + saldo.Soll13 + saldo.Soll14), 2);
                            saldo.Soll13 = 0;
                            saldo.Soll14 = 0;
                            // The credit periods are folded the same way. They were negated on
                            // reading, so the folded Haben12 keeps that sign, and the month-12
                            // credit booking negates it back.
                            saldo.Haben12 = Math.Round((saldo.Haben12 + saldo.Haben13 + saldo.Haben14), 2);
                            saldo.Haben13 = 0;
                            saldo.Haben14 = 0;

                            // Sums are rounded to two decimals, since adding twelve doubles can
                            // leave residues such as 0.30000000000000004.
                            saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                            // Math.Round without a mode rounds halves to the even digit, so a sum
                            // of exactly 0.125 gives 0.12 and 0.375 gives 0.38.
                            saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                            // The yearly movement is debit minus credit, and both are positive at
                            // this point. Example: JvkzSoll 100.00 and JvkZHaben 40.00 give 60.00.
                            // With EbSaldo -250.00 the end balance is -190.00.
                            saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                            saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                            // Bookings are written only when the mapping gave a non-empty account
                            // number. Otherwise the row ends without output.
                            if (!string.IsNullOrEmpty(konto_Temp))
                            {
                                // A zero opening balance gives no opening booking, but each
                                // monthly value below is still checked on its own.
                                if (saldo.EbSaldo != 0)
                                {
                                    // Every booking is a new object, so the entries added to
                                    // ListeBuchung do not share state.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    // Eröffnungsbuchung 
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    // Opening bookings are marked with BUCHUNGSSL "7", and the
                                    // monthly bookings below with "4".
                                    buchung.BUCHUNGSSL = "7";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;

                                    // The counter account of the opening booking is chosen by
                                    // range of the old number. The Sachkonten limit is tested
                                    // first with its own multiplier, then the debtor range with
                                    // the Personenkonten multiplier, and everything else falls to
                                    // the creditor account. Example: with multiplier 1 and a
                                    // debtor range of 10000 to 69999, AltKonto 70001 lands on
                                    // Neu_Skr_Sv_Kred, provided it lies above
                                    // Neu_Skr_Bis_Sachkonten. A value with a letter prefix is
                                    // compared by its number without the prefix.
                                    long altKontoNummer;
                                    if (!long.TryParse(buchung.AltKonto, out altKontoNummer))
                                        altKontoNummer = Convert.ToInt64(altKontoOhnePraefix);
                                    // A value with a digit prefix still parses as long, so it is
                                    // compared with the prefix included: prefix "1" and 70001 give
                                    // 170001. The Sachkonten test has no lower bound, so any
                                    // product at or below the limit picks Neu_Skr_Sv_Sach.
                                    if (altKontoNummer * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                    {
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                    }
                                    else if (altKontoNummer * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && altKontoNummer * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                    {
                                        // Both ends of the debtor range are inclusive. Example
                                        // with multiplier 1 and a range of 10000 to 69999:
                                        // AltKonto 15000 gives Neu_Skr_Sv_Deb, as long as 15000
                                        // lies above Neu_Skr_Bis_Sachkonten.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                    }
                                    else
                                    {
                                        // This branch takes every number above the Sachkonten
                                        // limit that is outside the debtor range, whether below
                                        // its start or above its end.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                    }
                                    // The signed opening balance is booked as it stands, so a
                                    // negative EbSaldo gives a negative BETRAG. EbSoll and EbHaben
                                    // play no part in this booking.
                                    buchung.BETRAG = saldo.EbSaldo;
                                    // The opening booking is dated like the month-1 bookings.
                                    buchung.WjMonat = 1;

                                    // The date goes through ToShortDateString and back through
                                    // DateTime.Parse, both in the current culture, so the round
                                    // trip holds on one machine.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    // Calendar month and year are read back from the date, so they
                                    // follow BuchungsMonat rather than the WjMonat value itself.
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    // BELEGDATUM is the same string as the booking date, so
                                    // document date and booking date never differ for these
                                    // bookings.
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // The document number is the new account plus the fiscal
                                    // month, for example "70001_1". The opening booking and both
                                    // month-1 bookings of an account share this number, and so do
                                    // the debit and credit bookings of every other month.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    // The text tells the opening booking apart from the monthly
                                    // ones, which carry "Monatsvortrag aus Saldenliste".
                                    buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                    // The opening booking is added before any monthly one. The
                                    // row's entries therefore appear in ListeBuchung as opening,
                                    // month 1 debit, month 1 credit, month 2 debit, and so on.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Each month gives up to two bookings, debit first and then
                                // credit. A period that is exactly 0 gives none. Debit amounts are
                                // booked positive, as read.
                                if (saldo.Soll01 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    // All monthly bookings go against Neu_Skr_VerrechnungsKonto,
                                    // unlike the opening booking, whose counter account depends on
                                    // the range check above.
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The debit is taken as read, so a negative debit in the file
                                    // gives a negative BETRAG.
                                    buchung.BETRAG = saldo.Soll01;
                                    // WjMonat is the fiscal month passed to BuchungsMonat, and it
                                    // also forms the second part of BELEGNR.
                                    buchung.WjMonat = 1;

                                    // Every booking calls BuchungsMonat again for its own month,
                                    // so the opening booking and both month-1 bookings get
                                    // identical date strings.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Haben01 was negated on reading, so this negation restores the
                                // sign from the file. With credits stored as negative values, the
                                // credit booking carries a negative BETRAG.
                                if (saldo.Haben01 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben01 * -1;
                                    buchung.WjMonat = 1;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Each month is checked on its own. A row whose opening balance
                                // and all periods are zero passes every filter above and still
                                // adds nothing.
                                if (saldo.Soll02 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // For month 2 the document number becomes, for example,
                                    // "70001_2", which is shared only with the month-2 credit
                                    // booking of the same account.
                                    buchung.BETRAG = saldo.Soll02;
                                    buchung.WjMonat = 2;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // The test uses the negated value, and -0.0 compares equal to 0,
                                // so a zero credit in the file skips this booking whatever its
                                // sign.
                                if (saldo.Haben02 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Example: a file credit of -75.50 in month 2 was read as
                                    // 75.50, so this booking gets BETRAG -75.50.
                                    buchung.BETRAG = saldo.Haben02 * -1;
                                    buchung.WjMonat = 2;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Months 3 to 12 repeat the same layout with only the saldo field
                                // and WjMonat changed. A change to the booking fields has to be
                                // made in all 24 monthly blocks and in the opening booking.
                                if (saldo.Soll03 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll03;
                                    buchung.WjMonat = 3;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben03 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Credits are rounded only in month 12, so a file value of
                                    // -12.345 in month 3 reaches BETRAG as -12.345.
                                    buchung.BETRAG = saldo.Haben03 * -1;
                                    buchung.WjMonat = 3;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll04 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll04;
                                    // WjMonat feeds both the date lookup and BELEGNR, so changing
                                    // it here moves the booking and renames its document together.
                                    buchung.WjMonat = 4;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben04 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    // UKONTO_KONTO is copied unchanged into every booking of the
                                    // row, so all of them carry the sub-account value left by the
                                    // mapping.
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben04 * -1;
                                    buchung.WjMonat = 4;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll05 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll05;
                                    buchung.WjMonat = 5;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben05 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben05 * -1;
                                    buchung.WjMonat = 5;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Debits and credits of the same month are written as two separate
                                // bookings and are never netted against each other.
                                if (saldo.Soll06 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll06;
                                    buchung.WjMonat = 6;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben06 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben06 * -1;
                                    buchung.WjMonat = 6;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                if (saldo.Soll07 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll07;
                                    buchung.WjMonat = 7;

                                    // If BuchungsMonat or DateTime.Parse throws here, the opening
                                    // booking and months 1 to 6 of this row stay in ListeBuchung,
                                    // and the row is still passed to ErrorResult.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben07 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben07 * -1;
                                    buchung.WjMonat = 7;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }


                                if (saldo.Soll08 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll08;
                                    buchung.WjMonat = 8;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben08 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben08 * -1;
                                    buchung.WjMonat = 8;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                if (saldo.Soll09 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    // Every booking keeps AltKonto with its prefix, so an entry
                                    // can be traced to the old account while KONTO holds the new
                                    // number.
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll09;
                                    buchung.WjMonat = 9;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben09 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Credit blocks differ from debit blocks only in the saldo
                                    // field and the extra negation. Without the negation, this
                                    // month's credit would carry the opposite sign from the other
                                    // months' credits.
                                    buchung.BETRAG = saldo.Haben09 * -1;
                                    buchung.WjMonat = 9;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                if (saldo.Soll10 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll10;
                                    // WjMonat 10 gives a document number such as "70001_10".
                                    // Document numbers are not zero-padded, so when sorted as
                                    // text, months 10 to 12 come before month 2.
                                    buchung.WjMonat = 10;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben10 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Haben10 * -1;
                                    buchung.WjMonat = 10;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month 11 is the last month booked without folding. Whatever the
                                // file holds in periods 13 and 14 appears only in month 12.
                                if (saldo.Soll11 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll11;
                                    buchung.WjMonat = 11;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben11 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The debit and credit bookings of a month match in every
                                    // field except BETRAG.
                                    buchung.BETRAG = saldo.Haben11 * -1;
                                    buchung.WjMonat = 11;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // At this point Soll12 already includes periods 13 and 14.
                                if (saldo.Soll12 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Soll12 went through Math.Round while folding, which makes
                                    // this the only debit amount that is rounded.
                                    buchung.BETRAG = saldo.Soll12;
                                    buchung.WjMonat = 12;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // At this point Haben12 already includes periods 13 and 14.
                                if (saldo.Haben12 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = wj;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto_Temp;
                                    buchung.KONTO = konto_Temp;
                                    buchung.UKONTO_KONTO = ukonto_temp;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Example: file credits of -10.00, -2.50 and -0.10 in periods
                                    // 12 to 14 are read as 10.00, 2.50 and 0.10 and fold to 12.60,
                                    // so this booking gets BETRAG -12.60.
                                    buchung.BETRAG = saldo.Haben12 * -1;
                                    buchung.WjMonat = 12;

                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    // This is the last possible booking of the row. Control then
                                    // leaves the try, and the read at the bottom of the loop moves
                                    // on to the next line.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                            }
                        }
                        catch (Exception exc)
                        {
                            // The exception and its line number go to the Saldo created for this
                            // row. Only a result whose text is "OK" lets reading continue.
                            if (saldo.ErrorResult(exc, zwschnr_csv).ToString() == "OK")
                            {
                                // The next line is read here because continue bypasses the read at
                                // the bottom of the loop.
                                line = sr.ReadLine();
                                continue;
                            }
                            else
                            {
                                // Any other result ends the loop. The rest of the file is not
                                // read, bookings already added stay in ListeBuchung, and the using
                                // block closes the file.
                                break;
                            }
                        }

                        // This is the normal advance after a processed row, including one whose
                        // konto_Temp was empty and that added nothing.
                        line = sr.ReadLine();
                    }
                }
            }
        }
        #endregion
    }
}
