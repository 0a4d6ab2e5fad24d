/*
 * Reads a semicolon-separated debtor balance list line by line and turns each accepted line into
 * an opening-balance booking and monthly debit and credit bookings for the new client. A line
 * passes through a fixed chain: it is split into fields and filtered by field 5 and by currency.
 * The old account is then normalised, cut to length and prefixed, checked against the skip list,
 * mapped to a new account and checked against the carry-forward accounts. Next, 14 periods and the
 * opening balance are read into a Saldo, periods 13 and 14 are folded into month 12, and a Buchung
 * is created for every non-zero amount. An exception within a line goes to that line's
 * Saldo.ErrorResult, whose answer decides whether reading goes on.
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
        /// <summary>
        /// Converts one debtor balance list into bookings. The first line is the header and is
        /// skipped. Each data line that passes the filters gives one opening-balance booking and up
        /// to 24 monthly bookings (debit and credit for months 1 to 12), all added to
        /// thirdPartyProvidersImport.ListeBuchung. Lines whose account is rejected go to the static
        /// hint list instead. Every amount that is zero produces no booking.
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(
            string pathSaldenlisteDebitoren,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Declared once for the whole method and reassigned for each parse attempt. After a
            // successful parse it is disposed and set back to null, so between lines it holds no
            // live reader.
            StringReader stringReader;

            // Amounts are parsed with en-US rules, so a dot is always the decimal separator
            // whatever the machine culture is. For example, "1234.56" gives 1234.56 even on a
            // German system, where the same text would read as 123456 under the local culture.
            System.Globalization.CultureInfo cultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Counts physical lines including the header, so the header is 1 and the first data
            // line is 2. The count is passed to ErrorResult so a failure can be tied to its line.
            long nr = 0;

            // The text encoding comes from the class member encoding. This StreamReader
            // constructor also looks for a byte order mark, which then takes precedence. The using
            // block closes the file on every way out of the loop, including the early return when
            // ErrorResult declines to go on.
            using (StreamReader reader = new StreamReader(pathSaldenlisteDebitoren, encoding))
            {
                // The first call reads the header. If the file is empty or its first line is
                // empty, this gives null or an empty string, the loop body never runs and no
                // booking is produced.
                String line = reader.ReadLine();

                // Reading stops at the first empty line as well as at end of file. A blank line in
                // the middle of the export therefore ends the import, and every line after it is
                // ignored.
                while (!string.IsNullOrEmpty(line))
                {
                    // Only the very first line is treated as the header. The counter must be
                    // raised before continue, otherwise every following line would be skipped as a
                    // header too.
                    if (nr == 0)
                    {
                        // Head überpringen!!
                        nr++;
                        // Reads the first data line. If it is missing or empty, the loop ends
                        // right after the header and nothing is booked.
                        line = reader.ReadLine();
                        // Returns to the loop test with the data line. The empty-line check runs
                        // again before nr is raised to 2 for it.
                        continue;
                    }
                    else
                    {
                        // Daten-Line !!
                        nr++;
                    }

                    // Created fresh for each line so that amounts never carry over from a previous
                    // line. It is declared before the try so the catch at the end can call
                    // ErrorResult on it.
                    Saldo saldoAlt = new Saldo();

                    // This first Buchung only serves to resolve the account. It receives the old
                    // account, the new account, the sub-account and the rejection flag, and it is
                    // the object stored in the hint list when the account is rejected.
                    Buchung buchung = new Buchung();

                    // Passed to the account lookup further down as the sub-account holder for this
                    // line.
                    Unterkonto unterkonto = new Unterkonto();

                    // The booking circle stays 0 for every booking built here.
                    int bukreis = 0;

                    // Declared outside both parse attempts so that whichever attempt succeeds
                    // leaves its result here for the second try block.
                    string[] fields;

                    // The line is parsed with quote handling first. If TextFieldParser throws on
                    // badly formed quotes, the same line is parsed again with quotes taken as
                    // plain characters. That is why every field below still strips '"' by hand.
                    try
                    {
                        // Wrapping the single line in a StringReader limits TextFieldParser to
                        // exactly this line, so parser state never spans two lines of the file.
                        stringReader = new StringReader(line);
                        // A new parser is created for every line. With quote handling on, a field
                        // written in quotes that contains a semicolon stays one field.
                        TextFieldParser tempParser = new TextFieldParser(stringReader);
                        // The semicolon is the only delimiter. A comma inside an amount such as
                        // 1,234.56 therefore stays inside its field.
                        tempParser.Delimiters = new string[] { ";" };
                        tempParser.TextFieldType = FieldType.Delimited;
                        // With quote handling on, a field that opens with a quote must close with
                        // one, followed by a delimiter or the end of the line. Otherwise
                        // ReadFields throws and the catch below takes over.
                        tempParser.HasFieldsEnclosedInQuotes = true;
                        // Returns every field of the line, however many there are. Indexes up to
                        // 35 are read later without a length check, so a line with fewer fields
                        // fails there and goes to ErrorResult.
                        fields = tempParser.ReadFields();
                        // Reached only when ReadFields succeeded. On an exception, control jumps
                        // straight to the catch and these three steps do not run.
                        tempParser.Close();
                        // Releases the per-line reader before the next line creates its own.
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception)
                    {
                        // In this fallback the quote characters stay inside the fields, and a ';'
                        // inside quotes splits the field. Later index positions can then shift. An
                        // exception thrown here is not caught inside the loop and leaves the
                        // method.
                        stringReader = new StringReader(line);
                        // A second parser for the same line, built the same way except that quotes
                        // are not treated specially.
                        TextFieldParser tempParser = new TextFieldParser(stringReader);
                        tempParser.Delimiters = new string[] { ";" };
                        tempParser.TextFieldType = FieldType.Delimited;
                        // Quotes are now ordinary characters. A line that failed above is split at
                        // every semicolon, whether or not the semicolon sits inside quotes.
                        tempParser.HasFieldsEnclosedInQuotes = false;
                        // Because the first ReadFields threw before its result was assigned,
                        // fields receives only what this second attempt returns.
                        fields = tempParser.ReadFields();
                        tempParser.Close();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    // Every exception from here on, whether a field index is out of range, an
                    // amount will not convert, the account is too short or an account is not
                    // numeric, is handed to ErrorResult together with the line number.
                    try
                    {
                        // Lines whose field 5 is "01" are dropped without any message or hint
                        // entry.
                        if (fields[5].Replace("\"", "") == "01")
                        {
                            // Filter
                            line = reader.ReadLine();
                            // Every early exit must read the next line before continue. Without it
                            // the loop would process the same line forever.
                            continue;
                        }
                        else if (fields[6].Replace("\"", "") != "EUR")
                        {
                            // Filter
                            line = reader.ReadLine();
                            // The currency test is an exact, case-sensitive match after quote
                            // removal. A value such as "eur", or "EUR" with a surrounding space,
                            // is dropped here just like a foreign currency.
                            continue;
                        }
                        else
                        {
                            // Field 0 holds the old account. Only quote characters are removed
                            // here. Surrounding spaces stay for now, and the numeric parse below
                            // accepts them and drops them in its ToString output, while a
                            // non-numeric account keeps them.
                            buchung.AltKonto = fields[0].Replace("\"", "");

                            // A purely numeric account is normalised through double, which removes
                            // leading zeros. For example, "0012345" becomes "12345". The
                            // truncation below then counts digits from this normalised form.
                            double testAltKonto;
                            // This parse uses the current culture, not the en-US culture used for
                            // amounts. An account with letters, such as "K100", fails the parse
                            // and stays as text.
                            if (double.TryParse(buchung.AltKonto, out testAltKonto))
                                buchung.AltKonto = testAltKonto.ToString();

                            // The account is cut to the configured length of person accounts. For
                            // example, "12345" with length 4 gives "1234". If the account is
                            // shorter than that length, Substring throws and the line goes to
                            // ErrorResult.
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                            // Captured after the truncation but before the prefix is added. The
                            // contra account choice further down can then fall back to the bare
                            // digits when the prefixed account is not a number.
                            string altKontoOhnePraefix = buchung.AltKonto;

                            // The prefix is added after the truncation, so it does not count
                            // toward the configured length.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                // Praefix vorne
                                buchung.AltKonto = faktoren.Praefix_Debitor + buchung.AltKonto;
                            }

                            // Stays false unless the skip check below returns true.
                            bool skip = false;

                            // A numeric account is passed through Int64 before the skip check, so
                            // the check always sees it without leading zeros or decimals. A
                            // non-numeric account, for example one with a letter prefix, is
                            // checked as it stands.
                            double testaltKonto;
                            // Example: "0012345" became "12345" above and, cut to length 4,
                            // "1234", which is checked here as "1234". A text that double accepts
                            // but Int64 does not, such as one with a decimal part, makes
                            // Convert.ToInt64 throw, and the line goes to ErrorResult.
                            if (double.TryParse(buchung.AltKonto, out testaltKonto))
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            else
                                skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                            // Accounts listed as skipped in the old chart are dropped without any
                            // hint entry.
                            if (skip)
                            {
                                // The next line is read first so the loop moves past the skipped
                                // account instead of testing it again.
                                line = reader.ReadLine();
                                continue;
                            }


                            // KONTO is the new account number. The call can also set UKONTO_KONTO
                            // and the Abgelehnt flag on this booking, and both are read right
                            // below.
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            // A rejected account is collected for the user, not booked. The list
                            // is static, so these entries add up across calls.
                            if (buchung.Abgelehnt)
                            {
                                // Nothing touches the stored object again, because every later
                                // booking uses a new Buchung. The hint entry therefore keeps the
                                // old account, new account and sub-account of this line.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                line = reader.ReadLine();
                                continue;
                            }

                            // These values are copied now because buchung is replaced by a fresh
                            // object for every booking below. After that, only these locals still
                            // hold the resolved accounts.
                            string altKonto = buchung.AltKonto;
                            // KONTO holds the lookup result as text. The carry-forward check and
                            // every document number below use this string form.
                            string konto = buchung.KONTO;
                            // Copied unchanged into every booking of this line, whatever value the
                            // lookup left in it.
                            string ukonto_Konto = buchung.UKONTO_KONTO;

                            // An account that maps onto one of the carry-forward accounts is
                            // skipped. Otherwise a carry-forward account would be booked against
                            // itself.
                            if (
                                buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                                buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                                buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                            {
                                // The comparison is on strings. It matches only when the lookup
                                // yields exactly the same digits as a configured carry-forward
                                // number, for example "9008" against 9008. The line is then
                                // dropped without a hint entry.
                                line = reader.ReadLine();
                                continue;
                            }



                            // Fields 7 to 20 hold debit periods 1 to 14, fields 21 to 34 hold
                            // credit periods 1 to 14, and field 35 holds the opening balance.
                            // Every data line must therefore have at least 36 fields.
                            saldoAlt.Soll01 = Convert.ToDouble(fields[7].Replace("\"", ""), cultureInfo);
                            // Each conversion uses en-US rules and allows group separators, so
                            // "1,234.56" reads as 1234.56. A German-style "1.234,56", or an empty
                            // field, throws FormatException, and the whole line goes to
                            // ErrorResult before any of its bookings are added.
                            saldoAlt.Soll02 = Convert.ToDouble(fields[8].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll03 = Convert.ToDouble(fields[9].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll04 = Convert.ToDouble(fields[10].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll05 = Convert.ToDouble(fields[11].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll06 = Convert.ToDouble(fields[12].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll07 = Convert.ToDouble(fields[13].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll08 = Convert.ToDouble(fields[14].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll09 = Convert.ToDouble(fields[15].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll10 = Convert.ToDouble(fields[16].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll11 = Convert.ToDouble(fields[17].Replace("\"", ""), cultureInfo);
                            saldoAlt.Soll12 = Convert.ToDouble(fields[18].Replace("\"", ""), cultureInfo);
                            // Period 13 is read like every other period, but it only matters once
                            // it has been added into month 12 below.
                            saldoAlt.Soll13 = Convert.ToDouble(fields[19].Replace("\"", ""), cultureInfo);
                            // Field 20 is the last debit column. Field 21 begins the credit
                            // columns.
                            saldoAlt.Soll14 = Convert.ToDouble(fields[20].Replace("\"", ""), cultureInfo);
                            // Credit values are negated on reading. For example, an export value
                            // of -150.00 is stored as 150.00, so the yearly difference below is
                            // debit minus credit.
                            saldoAlt.Haben01 = Convert.ToDouble(fields[21].Replace("\"", ""), cultureInfo) * -1;
                            // Negating a zero field gives negative zero, which still compares
                            // equal to 0. A zero credit month is therefore skipped later like any
                            // other zero amount.
                            saldoAlt.Haben02 = Convert.ToDouble(fields[22].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben03 = Convert.ToDouble(fields[23].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben04 = Convert.ToDouble(fields[24].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben05 = Convert.ToDouble(fields[25].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben06 = Convert.ToDouble(fields[26].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben07 = Convert.ToDouble(fields[27].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben08 = Convert.ToDouble(fields[28].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben09 = Convert.ToDouble(fields[29].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben10 = Convert.ToDouble(fields[30].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben11 = Convert.ToDouble(fields[31].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben12 = Convert.ToDouble(fields[32].Replace("\"", ""), cultureInfo) * -1;
                            saldoAlt.Haben13 = Convert.ToDouble(fields[33].Replace("\"", ""), cultureInfo) * -1;
                            // Field 34 is credit period 14, the last period column. The field
                            // after it is the opening balance.
                            saldoAlt.Haben14 = Convert.ToDouble(fields[34].Replace("\"", ""), cultureInfo) * -1;
                            // The opening balance keeps its sign: positive is debit, negative is
                            // credit.
                            saldoAlt.EbSaldo = Convert.ToDouble(fields[35].Replace("\"", ""), cultureInfo);

                            // Prüfen, ob ein 13, 14 Monatssaldo vorliegt, wenn ja den auf Monat 12 eintragen, damit es nicht verloren geht. Jahressumme bleibt erhalten
                            saldoAlt.Soll12 = Math.Round(saldoAlt.Soll12 + saldoAlt.Soll13 + saldoAlt.Soll14, 2);
                            // Periods 13 and 14 are cleared after folding so their amounts are not
                            // counted twice in the yearly sums below.
                            saldoAlt.Soll13 = 0;
                            saldoAlt.Soll14 = 0;

                            // Example: credit months 12, 13 and 14 read as 100.00, 20.00 and 5.00
                            // give 125.00 in month 12. Rounding to two decimals removes binary
                            // remainders that the addition of doubles can leave.
                            saldoAlt.Haben12 = Math.Round(saldoAlt.Haben12 + saldoAlt.Haben13 + saldoAlt.Haben14, 2);
                            // From here on, only months 1 to 12 hold credit amounts, and only
                            // those months are turned into bookings.
                            saldoAlt.Haben13 = 0;
                            saldoAlt.Haben14 = 0;

                            // The opening balance is split by sign. For example, EbSaldo = -300.00
                            // gives EbHaben = 300.00, while EbSoll keeps whatever value the Saldo
                            // object starts with.
                            if (saldoAlt.EbSaldo < 0)
                                saldoAlt.EbHaben = saldoAlt.EbSaldo * -1;
                            else
                                saldoAlt.EbSoll = saldoAlt.EbSaldo;

                            // The yearly sums cover only months 1 to 12. They are complete because
                            // periods 13 and 14 were folded into month 12 above.
                            saldoAlt.JvkzSoll = Math.Round(saldoAlt.Soll01 + saldoAlt.Soll02 + saldoAlt.Soll03 + saldoAlt.Soll04 + saldoAlt.Soll05 + saldoAlt.Soll06 + saldoAlt.Soll07 + saldoAlt.Soll08 + saldoAlt.Soll09 + saldoAlt.Soll10 + saldoAlt.Soll11 + saldoAlt.Soll12, 2);
                            // Both sums are positive for normal data because credits were negated
                            // on reading. The credit sum can therefore be subtracted from the
                            // debit sum directly.
                            saldoAlt.JvkZHaben = Math.Round(saldoAlt.Haben01 + saldoAlt.Haben02 + saldoAlt.Haben03 + saldoAlt.Haben04 + saldoAlt.Haben05 + saldoAlt.Haben06 + saldoAlt.Haben07 + saldoAlt.Haben08 + saldoAlt.Haben09 + saldoAlt.Haben10 + saldoAlt.Haben11 + saldoAlt.Haben12, 2);

                            // Example: debit sum 1,000.00 and credit sum 400.00 give a yearly
                            // movement of 600.00.
                            saldoAlt.JahrBewegung = Math.Round(saldoAlt.JvkzSoll - saldoAlt.JvkZHaben, 2);

                            // Example: an opening balance of -300.00 plus a movement of 600.00
                            // gives an end balance of 300.00.
                            saldoAlt.EndSaldo = Math.Round(saldoAlt.EbSaldo + saldoAlt.JahrBewegung, 2);

                            // Without a new account number no booking is written. The line is then
                            // dropped without any hint entry.
                            if (!string.IsNullOrEmpty(konto))
                            {
                                #region Anfangssaldo

                                // The opening booking goes to business-year month 1 under key "7"
                                // with the signed balance. Its contra account is chosen by the
                                // range that the old account falls into once multiplied.
                                if (saldoAlt.EbSaldo != 0)
                                {
                                    // A new object is needed for every booking because the list
                                    // stores the reference. Reusing one object would make all list
                                    // entries show the last values written.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    // The target client number comes from the settings and is the
                                    // same for every booking of the run.
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    // Holds 0, the value set once per line, for the opening
                                    // booking and for every monthly booking alike.
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    // Only the opening booking gets this key. It is what tells the
                                    // opening booking apart from the month-1 bookings that share
                                    // its date and document number.
                                    buchung.BUCHUNGSSL = "7";
                                    // Carries the old account with its prefix, taken from the
                                    // local copy because the first Buchung has been replaced.
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;

                                    // A numeric old account is used as it stands. A prefixed,
                                    // non-numeric account is placed by its number without the
                                    // prefix. The ranges are tested in order:
                                    // general ledger first, then debtors, and anything else falls
                                    // to creditors.
                                    long altKontoNummer;
                                    // A prefix made of digits still gives a number that parses, so
                                    // the prefixed value is used as it stands. Example: prefix "D"
                                    // with account "1234" gives "D1234", which fails, so 1234 is
                                    // used. Prefix "1" gives "11234", which parses and is used as
                                    // 11234.
                                    if (!long.TryParse(buchung.AltKonto, out altKontoNummer))
                                        altKontoNummer = Convert.ToInt64(altKontoOhnePraefix);
                                    // Example: old account 1234 with a general-ledger multiplier
                                    // of 10 gives 12340. If that is not above the general-ledger
                                    // upper bound, the general-ledger carry-forward account
                                    // becomes the contra account, and the debtor range is never
                                    // tested.
                                    if (altKontoNummer * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                    else if (altKontoNummer * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &&
                                        altKontoNummer * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                    else
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                                    // The amount keeps its sign, so a credit opening balance is
                                    // booked as a negative amount.
                                    buchung.BETRAG = saldoAlt.EbSaldo;
                                    // Business-year month 1 is handed to BuchungsMonat, which
                                    // gives the calendar date of the opening booking.
                                    buchung.WjMonat = 1;

                                    // The date is written as a short date in the current culture
                                    // and read back with DateTime.Parse in the same culture. Both
                                    // steps must use the same culture, or day and month can be
                                    // swapped or the parse can fail.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                                    // Business-year month and calendar month can differ. The
                                    // calendar month and year are taken from the date that
                                    // BuchungsMonat returns.
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    // The same text is parsed a second time for the year. Both
                                    // parses see the same string, so month and year come from one
                                    // date.
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    // The document date is the booking date itself.
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // The document number is the account plus the business-year
                                    // month, for example "10000_1". The opening booking and the
                                    // month-1 debit and credit bookings share it.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    // A fixed booking text used only for the opening booking.
                                    // Monthly bookings get a different fixed text.
                                    buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                                    // Added before any monthly booking, so for each account the
                                    // opening booking comes first in the list.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                #endregion

                                #region Monat 01 bis 12
                                // Each month gives at most one debit and one credit booking under
                                // key "4", always against the clearing account. A month with a
                                // zero amount is skipped. Debit comes before credit within a
                                // month, and months run in ascending order.
                                if (saldoAlt.Soll01 != 0)
                                {
                                    // Month-1 debit. A fresh object is filled from the local
                                    // copies of the accounts, because buchung no longer holds
                                    // them.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    // Every monthly booking uses the clearing account as its
                                    // contra account, whatever range the old account falls in.
                                    // Only the opening booking chooses by range.
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Debit amounts are booked as they were read, so a normal
                                    // debit is positive.
                                    buchung.BETRAG = saldoAlt.Soll01;
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // Example: new account 10000 in month 1 gives "10000_1", the
                                    // same document number as that account's opening booking.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    // Added even when the opening booking was skipped for a zero
                                    // opening balance, because each amount is tested on its own.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Tested on the negated value. A credit exported as -150.00 is
                                // 150.00 here and passes the test.
                                if (saldoAlt.Haben01 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Negating again gives back the sign the export had. For
                                    // example, an export value of -150.00 was read as 150.00 and
                                    // is booked as -150.00 here.
                                    buchung.BETRAG = saldoAlt.Haben01 * -1;
                                    // The debit and credit of the same month share WjMonat, and so
                                    // they share date and document number.
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    // Added after the month-1 debit, which keeps debit before
                                    // credit in the list.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month 2 repeats the month-1 steps. The month blocks differ only
                                // in the saldo field they read and the month number they set.
                                if (saldoAlt.Soll02 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll02;
                                    // For account 10000 this makes the document number "10000_2"
                                    // and the date of business-year month 2.
                                    buchung.WjMonat = 2;
                                    // If the business year does not start in January,
                                    // business-year month 2 maps to another calendar month. The
                                    // two parses below pick that month up.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Skipped when the month-2 credit is zero. A month can therefore
                                // end up with only a debit, only a credit, both or neither.
                                if (saldoAlt.Haben02 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Restores the export sign: a credit read as 80.00 is booked
                                    // as -80.00.
                                    buchung.BETRAG = saldoAlt.Haben02 * -1;
                                    buchung.WjMonat = 2;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-3 debit. A negative debit in the export stays negative
                                // here, because only credits are negated on reading.
                                if (saldoAlt.Soll03 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll03;
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    // The calendar month comes from the date, not from WjMonat, so
                                    // it may differ from 3.
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-3 credit, written only when its stored value is not zero.
                                if (saldoAlt.Haben03 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The amount written here is the negative of the credit stored
                                    // in saldoAlt.
                                    buchung.BETRAG = saldoAlt.Haben03 * -1;
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-4 debit, built the same way as the earlier months.
                                if (saldoAlt.Soll04 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Months 1 to 11 are not rounded before booking, so the amount
                                    // keeps whatever precision the conversion gave. Only month 12
                                    // was rounded by the folding step.
                                    buchung.BETRAG = saldoAlt.Soll04;
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-4 credit, following the month-4 debit in the list when
                                // both exist.
                                if (saldoAlt.Haben04 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // A negative stored credit would come out positive here. The
                                    // output sign is always the opposite of the stored value.
                                    buchung.BETRAG = saldoAlt.Haben04 * -1;
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-5 debit. Its document number ends in "_5".
                                if (saldoAlt.Soll05 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Taken straight from field 11 of the line.
                                    buchung.BETRAG = saldoAlt.Soll05;
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-5 credit, taken from field 25 and negated twice in total.
                                if (saldoAlt.Haben05 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Example: field 25 holding -42.10 was stored as 42.10 and is
                                    // booked as -42.10.
                                    buchung.BETRAG = saldoAlt.Haben05 * -1;
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-6 debit, field 12 of the line.
                                if (saldoAlt.Soll06 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll06;
                                    // Sets the business-year month that drives the date, the
                                    // calendar fields and the document number of this booking.
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-6 credit, field 26 of the line.
                                if (saldoAlt.Haben06 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Haben06 * -1;
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-7 debit, field 13 of the line.
                                if (saldoAlt.Soll07 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll07;
                                    buchung.WjMonat = 7;
                                    // BuchungsMonat receives the business-year month 7 and returns
                                    // the date this booking is posted on.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-7 credit, field 27 of the line.
                                if (saldoAlt.Haben07 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Haben07 * -1;
                                    buchung.WjMonat = 7;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-8 debit, field 14 of the line.
                                if (saldoAlt.Soll08 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll08;
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // Example: account 10000 gives "10000_8", shared with the
                                    // month-8 credit of the same account.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-8 credit, field 28 of the line.
                                if (saldoAlt.Haben08 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Haben08 * -1;
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-9 debit, field 15 of the line.
                                if (saldoAlt.Soll09 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll09;
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    // The year comes from the date as well, so a business year
                                    // spanning two calendar years gives later months the following
                                    // calendar year.
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-9 credit, field 29 of the line.
                                if (saldoAlt.Haben09 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Haben09 * -1;
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-10 debit, field 16 of the line.
                                if (saldoAlt.Soll10 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll10;
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    // The same fixed text as every other monthly booking, so only
                                    // key and text distinguish the opening booking.
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-10 credit, field 30 of the line.
                                if (saldoAlt.Haben10 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Haben10 * -1;
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-11 debit, field 17 of the line.
                                if (saldoAlt.Soll11 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Soll11;
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month-11 credit, field 31 of the line.
                                if (saldoAlt.Haben11 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldoAlt.Haben11 * -1;
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    // After this, only month 12 remains, which also carries the
                                    // folded periods.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Month 12 also carries the folded amounts of periods 13 and 14.
                                if (saldoAlt.Soll12 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Example: a month-12 debit of 200.00 with 50.00 in period 13
                                    // and 0 in period 14 is booked as a single amount of 250.00.
                                    buchung.BETRAG = saldoAlt.Soll12;
                                    // Month 12 is the last business-year month that gets a
                                    // booking. Periods 13 and 14 never get a month of their own.
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Tested on the folded value. If periods 12 to 14 cancel each
                                // other out to 0 after rounding, no month-12 credit booking is
                                // written.
                                if (saldoAlt.Haben12 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = bukreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = altKonto;
                                    buchung.KONTO = konto;
                                    buchung.UKONTO_KONTO = ukonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The folded credit goes out negated: 125.00 stored becomes
                                    // -125.00.
                                    buchung.BETRAG = saldoAlt.Haben12 * -1;
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                    // The last possible booking of this line. Afterwards control
                                    // leaves the try and falls through to reading the next line.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                #endregion
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult decides whether the import goes on. Any result other than
                        // "OK" ends the whole method, and the bookings already added stay in the
                        // lists. With "OK" the faulty line is dropped and reading goes on with the
                        // next line.
                        if (saldoAlt.ErrorResult(ex, nr).ToString() != "OK")
                            return;
                    }

                    // This read is reached both after a successful line and after an error that
                    // ErrorResult accepts.
                    line = reader.ReadLine();
                }
            }
        }
    }
}
