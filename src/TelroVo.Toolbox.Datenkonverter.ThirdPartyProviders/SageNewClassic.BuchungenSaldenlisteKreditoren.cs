/*
 * Reads a semicolon-separated creditor balance list line by line and turns each qualifying euro
 * row into postings for the import. Each data row is split with TextFieldParser and filtered. Its
 * old account number is normalised, truncated, optionally prefixed, checked for exclusion and then
 * mapped to a new account through Buchung. The opening balance and the monthly debit and credit
 * amounts are parsed into a Saldo, and periods 13 and 14 are folded into month 12. One new Buchung
 * per non-zero amount is added to the import's posting list. An exception in a row goes to
 * Saldo.ErrorResult, whose answer decides whether reading goes on or the method returns.
 */
using System;
using System.IO;

using Microsoft.VisualBasic.FileIO;

using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class SageNewClassic : IThirdPartyProvider
    {
        /// <summary>
        /// Turns each euro row of the creditor balance list into postings added to
        /// thirdPartyProvidersImport.ListeBuchung. Per account there is at most one opening-balance
        /// posting and one debit and one credit posting for each month 1 to 12. Rows are skipped
        /// when field 5 is "01", when the currency is not EUR, when the account is excluded, when
        /// it maps to a suspense account, or when it maps to an empty number.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(string pathSaldenlisteKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Holds the StringReader that feeds TextFieldParser for the current line only. Each
            // parsing attempt creates a new one and sets the variable back to null once that
            // attempt is done with it.
            StringReader reader;
            // Amounts in the file use a dot as decimal separator. en-US parses "1234.56" as
            // 1234.56 whatever the machine's regional settings are.
            var culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            // rowID is incremented before a row is parsed, so the value passed to ErrorResult is
            // the line that failed.
            var rowID = 0L;

            // The stream is opened with the class's encoding field and stays open for the whole
            // loop. The using block closes it at the end of the file and also when an error answer
            // makes the method return early from deep inside the loop.
            using (var sr_Saldenliste = new StreamReader(pathSaldenlisteKreditoren, encoding))
            {
                // text_Saldenliste always holds the next unprocessed line. Every path through the
                // loop body must read a new line before the next loop test, or the same line would
                // be handled again without end.
                var text_Saldenliste = default(string);
                // The first read fetches the header line. If the first line is empty or the file
                // has no lines, the loop never runs and no postings or hint entries are added at
                // all.
                text_Saldenliste = sr_Saldenliste.ReadLine();

                // Reading stops at the first empty line as well as at end of file, so any rows
                // after a blank line are never read.
                while (string.IsNullOrEmpty(text_Saldenliste) != true)
                {

                    // The first line is the column header. It only advances rowID, so rowID is 1
                    // on the header and 2 on the first data row, and each row's rowID matches its
                    // line number in the file.
                    if (rowID == 0L)
                    {
                        // Only this branch ever sees rowID at zero, so the header is never split
                        // or checked, even if it happens to look like a data row.
                        rowID = rowID + 1L;
                        // The header branch reads the following line itself, because the shared
                        // read at the end of the else branch is not reached from here.
                        text_Saldenliste = sr_Saldenliste.ReadLine();
                    }
                    else
                    {
                        // Counting happens before any check, so a row that is later skipped for
                        // its currency, its field 5 or its account still uses up a number.
                        // ErrorResult therefore always gets the real line position of a failed
                        // row.
                        rowID = rowID + 1L;

                        // A new Saldo for each row keeps the amounts of one account from carrying
                        // over into the next. ErrorResult is also called on this instance when the
                        // row fails, so it may hold the amounts parsed before the failure.
                        var saldo = new Saldo();

                        // This Buchung only serves to normalise and map the old account number.
                        // The postings themselves are separate objects created further down, each
                        // with the mapped values copied in.
                        var buchung = new Buchung();
                        // Passed to the account mapping call below together with faktoren and the
                        // old chart of accounts.
                        var unterKonto = new Unterkonto();
                        // Every posting made here uses booking circle 0.
                        short buchungsKreis = 0;
                        // Alt, KONTO and UKONTO_KONTO start empty and are filled only once the row
                        // has passed the field 5, currency, exclusion and rejection checks.
                        string Alt = string.Empty;
                        string KONTO = string.Empty;
                        string UKONTO_KONTO = string.Empty;

                        // felder is assigned by whichever of the two parsing attempts succeeds.
                        // Field indexes used below are zero-based, so field 0 is the first column
                        // and field 35 the thirty-sixth.
                        string[] felder;

                        // The first attempt honours quoted fields, so a semicolon inside quotes
                        // stays part of the field. If the parser throws on unbalanced quotes, the
                        // catch below parses the same line again with quotes taken literally.
                        try
                        {
                            // Wrapping the single line in a StringReader lets TextFieldParser
                            // split just this line instead of reading on into the file stream,
                            // which the outer loop controls.
                            reader = new StringReader(text_Saldenliste);

                            // The parser lives for one line only, and its using block disposes it
                            // before felder is used.
                            using (var fileReader = new TextFieldParser((TextReader)reader))
                            {

                                // Only the semicolon separates fields here, so commas and tabs
                                // stay part of a field's value.
                                fileReader.Delimiters = new string[1] { ";" };
                                fileReader.TextFieldType = FieldType.Delimited;
                                // With quote handling on, a field written as "A;B" comes back as
                                // A;B, and a doubled quote inside a quoted field comes back as a
                                // single quote mark. The later Replace calls then remove that mark
                                // as well.
                                fileReader.HasFieldsEnclosedInQuotes = true;
                                // ReadFields returns every field of the line at once. A line with
                                // too few semicolons gives a shorter array, which only shows up
                                // later as an index error when a missing column is read.
                                felder = fileReader.ReadFields();
                            }

                            reader.Dispose();
                            reader = null;
                        }
                        catch (Exception)
                        {
                            // Quotes are plain characters in this fallback, so fields may still
                            // carry quote marks. That is why every field read below has its quotes
                            // stripped with Replace.
                            reader = new StringReader(text_Saldenliste);

                            // A second parser is used for the retry, and the same line text is
                            // parsed again from its start through a new StringReader.
                            using (var fileReader = new TextFieldParser((TextReader)reader))
                            {
                                fileReader.Delimiters = new string[1] { ";" };
                                fileReader.TextFieldType = FieldType.Delimited;
                                // With quote handling off, a semicolon inside quotes splits the
                                // field, so a quoted semicolon starts a new field and every column
                                // after it moves one place to the right.
                                fileReader.HasFieldsEnclosedInQuotes = false;
                                felder = fileReader.ReadFields();
                            }

                            reader.Dispose();
                            // reader is cleared in both branches, so it never refers to the reader
                            // of an earlier line when the next line is parsed.
                            reader = null;
                        }

                        // Everything from the row filters to the last posting runs inside this
                        // try, so a failure at any step sends the row to ErrorResult. Postings
                        // that this row already added before the failure stay in ListeBuchung.
                        try
                        {

                            // Rows whose field 5 equals "01" after the quotes are removed never
                            // produce postings.
                            var t = felder[5].Replace(@"""", "") == "01";
                            // The comparison is exact text equality, so "01" and 01 both match
                            // after the quotes are stripped, while 1 or 001 do not match and the
                            // row carries on.
                            if (t)
                            {
                                // This check runs before any other column is touched, so such a
                                // row is skipped quietly even when it has only six fields and
                                // would fail later.
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            // Only euro accounts are imported. Rows in any other currency are
                            // skipped, so amounts never need converting.
                            t = felder[6].Replace(@"""", "") != "EUR";
                            // The comparison is exact and case-sensitive, so eur or Euro count as
                            // another currency and that row is skipped.
                            if (t)
                            {
                                // Rows skipped for their currency go neither to ErrorResult nor to
                                // the hint list, so they leave no trace in the import.
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            // Field 0 carries the old account number. From here on AltKonto is
                            // rewritten in place by the normalising, truncating and prefix steps,
                            // and all later checks see the rewritten value.
                            buchung.AltKonto = felder[0].Replace(@"""", "");

                            {
                                // test is only the out target for TryParse, and the parsed value
                                // replaces the text only when parsing succeeds.
                                var test = 0d;
                                var withBlock = buchung;
                                // Numeric account numbers go through double and back to drop
                                // leading zeros before truncation, e.g. "0070012" becomes "70012".
                                // Values that fail to parse are kept exactly as read.
                                if (double.TryParse(withBlock.AltKonto, out test))
                                    withBlock.AltKonto = test.ToString();
                            }

                            // Keeps only the first Alt_Skr_Laenge_Personenkonten characters, e.g.
                            // "7001234" with length 5 gives "70012". If the number is shorter than
                            // that length, Substring throws and the row goes to the ErrorResult
                            // handling below.
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));

                            // The creditor prefix is added after truncation, so it is not counted
                            // in the configured length.
                            if (faktoren.Praefix_Personen_Voranstellen)
                                buchung.AltKonto = faktoren.Praefix_Kreditor + buchung.AltKonto;

                            // Starts as false, so an account is kept unless SkipKonto_Check
                            // reports it as excluded.
                            var skipKonto_Check = false;
                            {
                                var test = 0d;

                                // A numeric number is passed through Int64 so the exclusion check
                                // sees it with no leading zeros or decimal part. A non-numeric
                                // number, such as one carrying a letter prefix, is checked as it
                                // stands.
                                if (double.TryParse(buchung.AltKonto, out test))
                                {
                                    // Leading zeros can show up again here only through a numeric
                                    // prefix, because the text was already normalised before
                                    // truncation. With prefix 0 and number 70012 the value 070012
                                    // reaches the check as 70012.
                                    skipKonto_Check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    // With prefix K, for example, the value K70012 is checked
                                    // exactly as written, prefix included, so the exclusion list
                                    // must hold the prefixed form for such accounts to match.
                                    skipKonto_Check = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }
                            }

                            // Excluded accounts are dropped before mapping, so they appear neither
                            // in the postings nor in the hint list.
                            if (skipKonto_Check)
                            {
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            // The new account number is worked out from the old one. Buchung may
                            // mark itself Abgelehnt and may set UKONTO_KONTO, which is copied into
                            // every posting of this row.
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterKonto).ToString();

                            // A rejected account is collected in the shared hint list and gets no
                            // postings. The rest of the file is still processed.
                            if (buchung.Abgelehnt)
                            {
                                // The mapping Buchung itself is stored, so the hint entry carries
                                // the old account number as it stood after normalising, truncating
                                // and prefixing.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            // These values are saved here because buchung is replaced by a new
                            // object before each posting, and every posting needs the same old
                            // account, new account and subaccount.
                            Alt = buchung.AltKonto;
                            KONTO = buchung.KONTO;
                            UKONTO_KONTO = buchung.UKONTO_KONTO;

                            // withBlock1 is a short name for faktoren. The three comparisons are
                            // on text, so KONTO matches a suspense account only when it equals
                            // that number's ToString exactly: 9990 matches 9990, but 09990 does
                            // not.
                            var withBlock1 = faktoren;
                            // Accounts that map onto one of the three suspense accounts are
                            // skipped. Otherwise the opening balance, which uses these accounts as
                            // counter account, could be booked against the same account.
                            if (buchung.KONTO == withBlock1.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == withBlock1.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == withBlock1.Neu_Skr_Sv_Sach.ToString())
                            {
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            {
                                // withBlock2 is a ref alias of saldo, so every field set through
                                // it is set on saldo itself and is seen by the totals and the
                                // postings below.
                                ref var withBlock2 = ref saldo;
                                // Fields 7 to 20 hold debit turnover for periods 1 to 14 in order.
                                // A missing column or an empty or non-numeric value throws and
                                // ends in the ErrorResult handling.
                                withBlock2.Soll01 = Convert.ToDouble(felder[7].Replace(@"""", ""), culture);
                                // Parsing uses the en-US culture set at the start. 1,234.56 with a
                                // thousands comma reads as 1234.56, and a comma decimal such as
                                // 12,50 reads as 1250 because the comma is taken as a group
                                // separator.
                                withBlock2.Soll02 = Convert.ToDouble(felder[8].Replace(@"""", ""), culture);
                                withBlock2.Soll03 = Convert.ToDouble(felder[9].Replace(@"""", ""), culture);
                                withBlock2.Soll04 = Convert.ToDouble(felder[10].Replace(@"""", ""), culture);
                                withBlock2.Soll05 = Convert.ToDouble(felder[11].Replace(@"""", ""), culture);
                                withBlock2.Soll06 = Convert.ToDouble(felder[12].Replace(@"""", ""), culture);
                                withBlock2.Soll07 = Convert.ToDouble(felder[13].Replace(@"""", ""), culture);
                                withBlock2.Soll08 = Convert.ToDouble(felder[14].Replace(@"""", ""), culture);
                                withBlock2.Soll09 = Convert.ToDouble(felder[15].Replace(@"""", ""), culture);
                                withBlock2.Soll10 = Convert.ToDouble(felder[16].Replace(@"""", ""), culture);
                                withBlock2.Soll11 = Convert.ToDouble(felder[17].Replace(@"""", ""), culture);
                                withBlock2.Soll12 = Convert.ToDouble(felder[18].Replace(@"""", ""), culture);
                                withBlock2.Soll13 = Convert.ToDouble(felder[19].Replace(@"""", ""), culture);
                                withBlock2.Soll14 = Convert.ToDouble(felder[20].Replace(@"""", ""), culture);


                                // Fields 21 to 34 hold credit turnover for periods 1 to 14. Each
                                // value is negated when stored, and the credit postings below
                                // negate it again, so a posted credit amount equals the value in
                                // the file. For example, -250.00 in the file is stored as 250.00
                                // and posted as -250.00.
                                withBlock2.Haben01 = Convert.ToDouble(felder[21].Replace(@"""", ""), culture) * -1D;
                                // Credit cells are parsed with the same culture as the debits, so
                                // an empty or non-numeric credit cell throws just as a debit cell
                                // does and the row goes to ErrorResult.
                                withBlock2.Haben02 = Convert.ToDouble(felder[22].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben03 = Convert.ToDouble(felder[23].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben04 = Convert.ToDouble(felder[24].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben05 = Convert.ToDouble(felder[25].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben06 = Convert.ToDouble(felder[26].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben07 = Convert.ToDouble(felder[27].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben08 = Convert.ToDouble(felder[28].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben09 = Convert.ToDouble(felder[29].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben10 = Convert.ToDouble(felder[30].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben11 = Convert.ToDouble(felder[31].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben12 = Convert.ToDouble(felder[32].Replace(@"""", ""), culture) * -1D;
                                withBlock2.Haben13 = Convert.ToDouble(felder[33].Replace(@"""", ""), culture) * -1D;
                                // Field 34 is the last turnover column. A row needs at least 36
                                // fields in all, because field 35 is read next.
                                withBlock2.Haben14 = Convert.ToDouble(felder[34].Replace(@"""", ""), culture) * -1D;

                                // Field 35 is the signed opening balance. A negative value is
                                // stored as a positive credit amount, e.g. -800.00 gives EbHaben
                                // 800.00. Zero leaves both EbSoll and EbHaben unset.
                                withBlock2.EbSaldo = Convert.ToDouble(felder[35].Replace(@"""", ""), culture);
                                // Only one of EbHaben and EbSoll is written for each row. A
                                // negative balance fills EbHaben, and any other value, zero
                                // included, goes through the else branch.
                                if (withBlock2.EbSaldo < 0.0D)
                                {
                                    withBlock2.EbHaben = withBlock2.EbSaldo * -1D;
                                }
                                else
                                {
                                    // A positive balance such as 1200.00 is stored in EbSoll
                                    // unchanged. The opening-balance posting later takes EbSaldo
                                    // itself with its sign, not EbSoll or EbHaben.
                                    withBlock2.EbSoll = withBlock2.EbSaldo;
                                }

                                // Periods 13 and 14 have no posting month of their own, so they
                                // are added into month 12 and cleared. For example, 100.00 + 20.00
                                // + 5.00 gives Soll12 125.00. Rounding to cents removes
                                // floating-point remainders from the sum.
                                withBlock2.Soll12 = Math.Round(withBlock2.Soll12 + withBlock2.Soll13 + withBlock2.Soll14, 2);
                                // The folded sum now sits only in Soll12, so clearing Soll13 and
                                // Soll14 leaves no debit turnover outside months 1 to 12 for the
                                // totals below.
                                withBlock2.Soll13 = 0.0D;
                                withBlock2.Soll14 = 0.0D;

                                // Credits follow the same rule as the debits above, so no turnover
                                // from periods 13 and 14 is lost.
                                withBlock2.Haben12 = Math.Round(withBlock2.Haben12 + withBlock2.Haben13 + withBlock2.Haben14, 2);
                                // Stored credits are already negated at this point, so the fold
                                // adds positive numbers for the usual negative file values. Only
                                // the month 12 sum is rounded here.
                                withBlock2.Haben13 = 0.0D;
                                withBlock2.Haben14 = 0.0D;
                            }
                            {
                                // withBlock3 aliases saldo by ref, so reading saldo.Soll01 and
                                // writing withBlock3.JvkzSoll act on the same Saldo.
                                ref var withBlock3 = ref saldo;
                                // Annual totals are built from months 1 to 12 only, after periods
                                // 13 and 14 have been folded in.
                                withBlock3.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                                // Because credits were stored negated, this total is positive for
                                // the usual negative file values. File credits of -200.00 and
                                // -250.00 give JvkZHaben 450.00.
                                withBlock3.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                                // JahrBewegung is the debit total minus that positive credit
                                // total. For example, 300.00 - 450.00 gives -150.00, which is the
                                // net movement that the closing balance adds to the opening
                                // balance.
                                withBlock3.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                                // Closing balance = opening balance + debit total - credit total.
                                // For example, 1000.00 + 300.00 - 450.00 gives 850.00.
                                withBlock3.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);
                            }

                            // An account that maps to an empty number has its amounts parsed but
                            // gets no postings.
                            if (string.IsNullOrEmpty(KONTO))
                            {
                                // This check comes after the amounts are parsed, so a row that
                                // maps to an empty account but has a bad amount still reaches
                                // ErrorResult instead of being skipped quietly.
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            {
                                // withBlock4 gives the posting code below a short name for this
                                // row's amounts. One row can add up to twenty-five postings: one
                                // opening balance plus a debit and a credit for each of the twelve
                                // months.
                                var withBlock4 = saldo;
                                // An opening balance of exactly zero produces no posting.
                                if (withBlock4.EbSaldo != 0.0D)
                                {
                                    // Every posting is a new object because each one added to
                                    // ListeBuchung stays referenced there. Reusing one object
                                    // would change postings that were already added.
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        // withBlock5 names the new opening-balance Buchung, so
                                        // each field is set on it before it is added to the list.
                                        var withBlock5 = buchung;
                                        // The client number comes from faktoren and is the same
                                        // for every posting this method adds, in every row.
                                        withBlock5.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        // buchungsKreis is the local value 0, shared by all
                                        // postings of the row.
                                        withBlock5.BUCHUNGSKREIS = buchungsKreis;
                                        // Posting key "7" marks the opening-balance transfer. The
                                        // monthly turnover postings below use "4".
                                        withBlock5.BUCHUNGSSL = "7";
                                        withBlock5.AltKonto = Alt;
                                        withBlock5.KONTO = KONTO;
                                        withBlock5.UKONTO_KONTO = UKONTO_KONTO;

                                        // The counter account depends on which range the old
                                        // number falls into after scaling. For example, 70012 with
                                        // multiplier 10 gives 700120, which is compared with the
                                        // limits. Anything above the general-ledger limit and
                                        // outside the debtor range is given the creditor suspense
                                        // account. A non-numeric creditor prefix is left out of
                                        // the check; the rest must be numeric, or Convert.ToInt64
                                        // throws.
                                        var altNummer = withBlock5.AltKonto;
                                        // The ?? makes sure StartsWith and Length below get a
                                        // string, empty rather than null, even when no creditor
                                        // prefix is set.
                                        var praefixKreditor = Convert.ToString(faktoren.Praefix_Kreditor) ?? string.Empty;
                                        // The prefix is stripped only when the whole value is not
                                        // a valid long and starts with the prefix. With prefix K,
                                        // K70012 becomes 70012. With a numeric prefix 9, 970012
                                        // parses as a long and keeps its 9 for the range test.
                                        if (faktoren.Praefix_Personen_Voranstellen && !long.TryParse(altNummer, out _) && altNummer.StartsWith(praefixKreditor))
                                            altNummer = altNummer.Substring(praefixKreditor.Length);

                                        // The general-ledger test uses the general-ledger
                                        // multiplier, and the debtor test below uses the
                                        // person-account multiplier. A value that is still not
                                        // numeric here, such as KX12 with prefix K, makes
                                        // Convert.ToInt64 throw before this row's first posting is
                                        // added.
                                        if (Convert.ToInt64(altNummer) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                        {
                                            // The scaled number is at or below the general-ledger
                                            // limit, so the opening balance goes against the
                                            // general-ledger suspense account.
                                            withBlock5.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                        }
                                        else if (Convert.ToInt64(altNummer) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(altNummer) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                        {
                                            // The scaled number lies in the debtor range, limits
                                            // included on both ends, so the debtor suspense
                                            // account becomes the counter account.
                                            withBlock5.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                        }
                                        else
                                        {
                                            // Every other number, including those in the creditor
                                            // range, takes the creditor suspense account.
                                            withBlock5.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                        }

                                        // The opening balance is posted with its sign and always
                                        // in fiscal month 1.
                                        withBlock5.BETRAG = withBlock4.EbSaldo;
                                        withBlock5.WjMonat = 1;
                                        // The date is built from the fiscal month and stored as a
                                        // short date string under the current culture.
                                        // DateTime.Parse reads it back under the same culture, so
                                        // calendar month and year stay consistent even when the
                                        // fiscal year does not start in January.
                                        withBlock5.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock5.WjMonat)).ToShortDateString();
                                        // The same string is parsed twice, once for the month and
                                        // once for the year. Both are stored as text without
                                        // leading zeros, so March becomes 3.
                                        withBlock5.KaldenderJahrMonat = System.DateTime.Parse(withBlock5.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock5.KaldenderJahrJahr = System.DateTime.Parse(withBlock5.BUCHUNGSDATUMTAG).Year.ToString();
                                        // The document date is the posting date, so both fields
                                        // carry the same short date string.
                                        withBlock5.BELEGDATUM = withBlock5.BUCHUNGSDATUMTAG;
                                        // The document number is the new account plus the fiscal
                                        // month, e.g. "70012_3". The debit and credit postings of
                                        // the same month share this number with each other, and in
                                        // month 1 also with the opening balance.
                                        withBlock5.BELEGNR = withBlock5.KONTO + "_" + withBlock5.WjMonat.ToString();
                                        // This fixed text marks the opening-balance transfer. The
                                        // monthly postings below use a different fixed text, which
                                        // lets the two kinds be told apart in ListeBuchung.
                                        withBlock5.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                        // The opening balance is always the first posting of its
                                        // row in ListeBuchung, ahead of all monthly postings of
                                        // the same account.
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // Each month gets a debit posting only when its turnover is
                                // non-zero. Months with no movement add nothing to the list.
                                if (withBlock4.Soll01 != 0.0D)
                                {
                                    // Each monthly posting repeats the field setup of the opening
                                    // balance. Only the posting key, the counter account, the
                                    // amount source, the sign handling, the month and the text
                                    // change.
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock6 = buchung;
                                        withBlock6.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock6.BUCHUNGSKREIS = buchungsKreis;
                                        // Posting key 4 is the same for debit and credit turnover,
                                        // so the sign of BETRAG is the only field that tells the
                                        // two apart.
                                        withBlock6.BUCHUNGSSL = "4";
                                        withBlock6.AltKonto = Alt;
                                        withBlock6.KONTO = KONTO;
                                        withBlock6.UKONTO_KONTO = UKONTO_KONTO;
                                        // Monthly turnover is always posted against the clearing
                                        // account, whatever range the account falls in.
                                        withBlock6.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        // Debit turnover is posted with its sign as read, so a
                                        // negative debit in field 7, such as -30.00, becomes a
                                        // posting of -30.00.
                                        withBlock6.BETRAG = withBlock4.Soll01;
                                        // Fiscal month 1 is also the month of the opening balance,
                                        // so this posting gets the same date as the opening
                                        // balance.
                                        withBlock6.WjMonat = 1;
                                        // BuchungsMonat gets the fiscal month as an int. Its date
                                        // fills the posting date, the document date and the
                                        // calendar month and year fields in the same way as for
                                        // the opening balance.
                                        withBlock6.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock6.WjMonat)).ToShortDateString();
                                        withBlock6.KaldenderJahrMonat = System.DateTime.Parse(withBlock6.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock6.KaldenderJahrJahr = System.DateTime.Parse(withBlock6.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock6.BELEGDATUM = withBlock6.BUCHUNGSDATUMTAG;
                                        withBlock6.BELEGNR = withBlock6.KONTO + "_" + withBlock6.WjMonat.ToString();
                                        withBlock6.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        // In ListeBuchung this debit follows the opening balance,
                                        // if there is one, and comes before the month 1 credit.
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // Credit turnover for the month is posted separately from debit
                                // turnover, never netted against it. The second negation restores
                                // the sign of the file value.
                                if (withBlock4.Haben01 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock7 = buchung;
                                        withBlock7.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock7.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock7.BUCHUNGSSL = "4";
                                        withBlock7.AltKonto = Alt;
                                        withBlock7.KONTO = KONTO;
                                        withBlock7.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock7.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        // The second negation also holds for positive credits in
                                        // the file: 15.00 in field 21 is stored as -15.00 and
                                        // posted as 15.00 again.
                                        withBlock7.BETRAG = withBlock4.Haben01 * -1D;
                                        withBlock7.WjMonat = 1;
                                        withBlock7.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock7.WjMonat)).ToShortDateString();
                                        withBlock7.KaldenderJahrMonat = System.DateTime.Parse(withBlock7.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock7.KaldenderJahrJahr = System.DateTime.Parse(withBlock7.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock7.BELEGDATUM = withBlock7.BUCHUNGSDATUMTAG;
                                        withBlock7.BELEGNR = withBlock7.KONTO + "_" + withBlock7.WjMonat.ToString();
                                        withBlock7.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 2 debit, read from field 8, goes to fiscal month 2
                                // with document number KONTO_2. A cell reading 0 or 0.00 adds no
                                // posting.
                                if (withBlock4.Soll02 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock8 = buchung;
                                        withBlock8.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock8.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock8.BUCHUNGSSL = "4";
                                        withBlock8.AltKonto = Alt;
                                        withBlock8.KONTO = KONTO;
                                        withBlock8.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock8.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock8.BETRAG = withBlock4.Soll02;
                                        // WjMonat is the fiscal month. The calendar month can
                                        // differ and is taken from the date two lines below.
                                        withBlock8.WjMonat = 2;
                                        withBlock8.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock8.WjMonat)).ToShortDateString();
                                        withBlock8.KaldenderJahrMonat = System.DateTime.Parse(withBlock8.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock8.KaldenderJahrJahr = System.DateTime.Parse(withBlock8.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock8.BELEGDATUM = withBlock8.BUCHUNGSDATUMTAG;
                                        withBlock8.BELEGNR = withBlock8.KONTO + "_" + withBlock8.WjMonat.ToString();
                                        withBlock8.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 2 credit comes from field 22. It reaches the list
                                // right after the month 2 debit, or on its own when that debit is
                                // zero.
                                if (withBlock4.Haben02 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock9 = buchung;
                                        withBlock9.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock9.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock9.BUCHUNGSSL = "4";
                                        withBlock9.AltKonto = Alt;
                                        withBlock9.KONTO = KONTO;
                                        withBlock9.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock9.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock9.BETRAG = withBlock4.Haben02 * -1D;
                                        withBlock9.WjMonat = 2;
                                        withBlock9.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock9.WjMonat)).ToShortDateString();
                                        withBlock9.KaldenderJahrMonat = System.DateTime.Parse(withBlock9.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock9.KaldenderJahrJahr = System.DateTime.Parse(withBlock9.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock9.BELEGDATUM = withBlock9.BUCHUNGSDATUMTAG;
                                        withBlock9.BELEGNR = withBlock9.KONTO + "_" + withBlock9.WjMonat.ToString();
                                        withBlock9.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 3 debit comes from field 9. For KONTO 70012 its
                                // document number is 70012_3.
                                if (withBlock4.Soll03 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock10 = buchung;
                                        withBlock10.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock10.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock10.BUCHUNGSSL = "4";
                                        withBlock10.AltKonto = Alt;
                                        withBlock10.KONTO = KONTO;
                                        withBlock10.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock10.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock10.BETRAG = withBlock4.Soll03;
                                        withBlock10.WjMonat = 3;
                                        withBlock10.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock10.WjMonat)).ToShortDateString();
                                        withBlock10.KaldenderJahrMonat = System.DateTime.Parse(withBlock10.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock10.KaldenderJahrJahr = System.DateTime.Parse(withBlock10.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock10.BELEGDATUM = withBlock10.BUCHUNGSDATUMTAG;
                                        withBlock10.BELEGNR = withBlock10.KONTO + "_" + withBlock10.WjMonat.ToString();
                                        withBlock10.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 3 credit comes from field 23 and is posted with the
                                // file's value, so -42.10 in the file stays -42.10.
                                if (withBlock4.Haben03 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock11 = buchung;
                                        withBlock11.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock11.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock11.BUCHUNGSSL = "4";
                                        withBlock11.AltKonto = Alt;
                                        withBlock11.KONTO = KONTO;
                                        withBlock11.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock11.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock11.BETRAG = withBlock4.Haben03 * -1D;
                                        withBlock11.WjMonat = 3;
                                        withBlock11.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock11.WjMonat)).ToShortDateString();
                                        withBlock11.KaldenderJahrMonat = System.DateTime.Parse(withBlock11.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock11.KaldenderJahrJahr = System.DateTime.Parse(withBlock11.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock11.BELEGDATUM = withBlock11.BUCHUNGSDATUMTAG;
                                        withBlock11.BELEGNR = withBlock11.KONTO + "_" + withBlock11.WjMonat.ToString();
                                        withBlock11.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 4 debit comes from field 10. Like every month from 1
                                // to 11, it is posted exactly as parsed, without rounding.
                                if (withBlock4.Soll04 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock12 = buchung;
                                        withBlock12.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock12.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock12.BUCHUNGSSL = "4";
                                        withBlock12.AltKonto = Alt;
                                        withBlock12.KONTO = KONTO;
                                        withBlock12.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock12.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock12.BETRAG = withBlock4.Soll04;
                                        withBlock12.WjMonat = 4;
                                        withBlock12.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock12.WjMonat)).ToShortDateString();
                                        withBlock12.KaldenderJahrMonat = System.DateTime.Parse(withBlock12.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock12.KaldenderJahrJahr = System.DateTime.Parse(withBlock12.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock12.BELEGDATUM = withBlock12.BUCHUNGSDATUMTAG;
                                        withBlock12.BELEGNR = withBlock12.KONTO + "_" + withBlock12.WjMonat.ToString();
                                        withBlock12.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 4 credit comes from field 24 and shares document
                                // number KONTO_4 with the month 4 debit.
                                if (withBlock4.Haben04 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock13 = buchung;
                                        withBlock13.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock13.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock13.BUCHUNGSSL = "4";
                                        withBlock13.AltKonto = Alt;
                                        withBlock13.KONTO = KONTO;
                                        withBlock13.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock13.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock13.BETRAG = withBlock4.Haben04 * -1D;
                                        withBlock13.WjMonat = 4;
                                        withBlock13.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock13.WjMonat)).ToShortDateString();
                                        withBlock13.KaldenderJahrMonat = System.DateTime.Parse(withBlock13.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock13.KaldenderJahrJahr = System.DateTime.Parse(withBlock13.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock13.BELEGDATUM = withBlock13.BUCHUNGSDATUMTAG;
                                        withBlock13.BELEGNR = withBlock13.KONTO + "_" + withBlock13.WjMonat.ToString();
                                        withBlock13.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 5 debit comes from field 11 and is posted against the
                                // clearing account from faktoren.
                                if (withBlock4.Soll05 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock14 = buchung;
                                        withBlock14.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock14.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock14.BUCHUNGSSL = "4";
                                        withBlock14.AltKonto = Alt;
                                        withBlock14.KONTO = KONTO;
                                        withBlock14.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock14.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock14.BETRAG = withBlock4.Soll05;
                                        withBlock14.WjMonat = 5;
                                        withBlock14.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock14.WjMonat)).ToShortDateString();
                                        withBlock14.KaldenderJahrMonat = System.DateTime.Parse(withBlock14.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock14.KaldenderJahrJahr = System.DateTime.Parse(withBlock14.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock14.BELEGDATUM = withBlock14.BUCHUNGSDATUMTAG;
                                        withBlock14.BELEGNR = withBlock14.KONTO + "_" + withBlock14.WjMonat.ToString();
                                        withBlock14.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 5 credit comes from field 25. An amount such as 0.001
                                // is not zero and still produces a posting, because only exact
                                // zero is skipped.
                                if (withBlock4.Haben05 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock15 = buchung;
                                        withBlock15.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock15.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock15.BUCHUNGSSL = "4";
                                        withBlock15.AltKonto = Alt;
                                        withBlock15.KONTO = KONTO;
                                        withBlock15.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock15.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock15.BETRAG = withBlock4.Haben05 * -1D;
                                        withBlock15.WjMonat = 5;
                                        withBlock15.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock15.WjMonat)).ToShortDateString();
                                        withBlock15.KaldenderJahrMonat = System.DateTime.Parse(withBlock15.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock15.KaldenderJahrJahr = System.DateTime.Parse(withBlock15.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock15.BELEGDATUM = withBlock15.BUCHUNGSDATUMTAG;
                                        withBlock15.BELEGNR = withBlock15.KONTO + "_" + withBlock15.WjMonat.ToString();
                                        withBlock15.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 6 debit comes from field 12 and lands in fiscal month
                                // 6, whatever calendar month BuchungsMonat gives for it.
                                if (withBlock4.Soll06 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock16 = buchung;
                                        withBlock16.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock16.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock16.BUCHUNGSSL = "4";
                                        withBlock16.AltKonto = Alt;
                                        withBlock16.KONTO = KONTO;
                                        withBlock16.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock16.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock16.BETRAG = withBlock4.Soll06;
                                        withBlock16.WjMonat = 6;
                                        withBlock16.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock16.WjMonat)).ToShortDateString();
                                        withBlock16.KaldenderJahrMonat = System.DateTime.Parse(withBlock16.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock16.KaldenderJahrJahr = System.DateTime.Parse(withBlock16.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock16.BELEGDATUM = withBlock16.BUCHUNGSDATUMTAG;
                                        withBlock16.BELEGNR = withBlock16.KONTO + "_" + withBlock16.WjMonat.ToString();
                                        withBlock16.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 6 credit comes from field 26, posted with the file's
                                // sign under document number KONTO_6.
                                if (withBlock4.Haben06 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock17 = buchung;
                                        withBlock17.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock17.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock17.BUCHUNGSSL = "4";
                                        withBlock17.AltKonto = Alt;
                                        withBlock17.KONTO = KONTO;
                                        withBlock17.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock17.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock17.BETRAG = withBlock4.Haben06 * -1D;
                                        withBlock17.WjMonat = 6;
                                        withBlock17.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock17.WjMonat)).ToShortDateString();
                                        withBlock17.KaldenderJahrMonat = System.DateTime.Parse(withBlock17.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock17.KaldenderJahrJahr = System.DateTime.Parse(withBlock17.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock17.BELEGDATUM = withBlock17.BUCHUNGSDATUMTAG;
                                        withBlock17.BELEGNR = withBlock17.KONTO + "_" + withBlock17.WjMonat.ToString();
                                        withBlock17.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 7 debit comes from field 13. Debit and credit of a
                                // month are never netted, so 100.00 debit and -100.00 credit give
                                // two postings.
                                if (withBlock4.Soll07 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock18 = buchung;
                                        withBlock18.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock18.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock18.BUCHUNGSSL = "4";
                                        withBlock18.AltKonto = Alt;
                                        withBlock18.KONTO = KONTO;
                                        withBlock18.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock18.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock18.BETRAG = withBlock4.Soll07;
                                        withBlock18.WjMonat = 7;
                                        withBlock18.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock18.WjMonat)).ToShortDateString();
                                        withBlock18.KaldenderJahrMonat = System.DateTime.Parse(withBlock18.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock18.KaldenderJahrJahr = System.DateTime.Parse(withBlock18.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock18.BELEGDATUM = withBlock18.BUCHUNGSDATUMTAG;
                                        withBlock18.BELEGNR = withBlock18.KONTO + "_" + withBlock18.WjMonat.ToString();
                                        withBlock18.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 7 credit comes from field 27 and follows the month 7
                                // debit in the list.
                                if (withBlock4.Haben07 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock19 = buchung;
                                        withBlock19.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock19.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock19.BUCHUNGSSL = "4";
                                        withBlock19.AltKonto = Alt;
                                        withBlock19.KONTO = KONTO;
                                        withBlock19.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock19.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock19.BETRAG = withBlock4.Haben07 * -1D;
                                        withBlock19.WjMonat = 7;
                                        withBlock19.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock19.WjMonat)).ToShortDateString();
                                        withBlock19.KaldenderJahrMonat = System.DateTime.Parse(withBlock19.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock19.KaldenderJahrJahr = System.DateTime.Parse(withBlock19.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock19.BELEGDATUM = withBlock19.BUCHUNGSDATUMTAG;
                                        withBlock19.BELEGNR = withBlock19.KONTO + "_" + withBlock19.WjMonat.ToString();
                                        withBlock19.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 8 debit comes from field 14 and uses document number
                                // KONTO_8.
                                if (withBlock4.Soll08 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock20 = buchung;
                                        withBlock20.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock20.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock20.BUCHUNGSSL = "4";
                                        withBlock20.AltKonto = Alt;
                                        withBlock20.KONTO = KONTO;
                                        withBlock20.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock20.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock20.BETRAG = withBlock4.Soll08;
                                        withBlock20.WjMonat = 8;
                                        withBlock20.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock20.WjMonat)).ToShortDateString();
                                        withBlock20.KaldenderJahrMonat = System.DateTime.Parse(withBlock20.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock20.KaldenderJahrJahr = System.DateTime.Parse(withBlock20.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock20.BELEGDATUM = withBlock20.BUCHUNGSDATUMTAG;
                                        withBlock20.BELEGNR = withBlock20.KONTO + "_" + withBlock20.WjMonat.ToString();
                                        withBlock20.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 8 credit comes from field 28, with its sign handled
                                // through the same double negation as in every month.
                                if (withBlock4.Haben08 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock21 = buchung;
                                        withBlock21.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock21.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock21.BUCHUNGSSL = "4";
                                        withBlock21.AltKonto = Alt;
                                        withBlock21.KONTO = KONTO;
                                        withBlock21.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock21.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock21.BETRAG = withBlock4.Haben08 * -1D;
                                        withBlock21.WjMonat = 8;
                                        withBlock21.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock21.WjMonat)).ToShortDateString();
                                        withBlock21.KaldenderJahrMonat = System.DateTime.Parse(withBlock21.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock21.KaldenderJahrJahr = System.DateTime.Parse(withBlock21.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock21.BELEGDATUM = withBlock21.BUCHUNGSDATUMTAG;
                                        withBlock21.BELEGNR = withBlock21.KONTO + "_" + withBlock21.WjMonat.ToString();
                                        withBlock21.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 9 debit comes from field 15 and is posted under key 4
                                // against the clearing account.
                                if (withBlock4.Soll09 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock22 = buchung;
                                        withBlock22.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock22.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock22.BUCHUNGSSL = "4";
                                        withBlock22.AltKonto = Alt;
                                        withBlock22.KONTO = KONTO;
                                        withBlock22.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock22.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock22.BETRAG = withBlock4.Soll09;
                                        withBlock22.WjMonat = 9;
                                        withBlock22.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock22.WjMonat)).ToShortDateString();
                                        withBlock22.KaldenderJahrMonat = System.DateTime.Parse(withBlock22.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock22.KaldenderJahrJahr = System.DateTime.Parse(withBlock22.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock22.BELEGDATUM = withBlock22.BUCHUNGSDATUMTAG;
                                        withBlock22.BELEGNR = withBlock22.KONTO + "_" + withBlock22.WjMonat.ToString();
                                        withBlock22.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 9 credit comes from field 29 and shares its date with
                                // the month 9 debit.
                                if (withBlock4.Haben09 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock23 = buchung;
                                        withBlock23.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock23.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock23.BUCHUNGSSL = "4";
                                        withBlock23.AltKonto = Alt;
                                        withBlock23.KONTO = KONTO;
                                        withBlock23.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock23.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock23.BETRAG = withBlock4.Haben09 * -1D;
                                        withBlock23.WjMonat = 9;
                                        withBlock23.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock23.WjMonat)).ToShortDateString();
                                        withBlock23.KaldenderJahrMonat = System.DateTime.Parse(withBlock23.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock23.KaldenderJahrJahr = System.DateTime.Parse(withBlock23.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock23.BELEGDATUM = withBlock23.BUCHUNGSDATUMTAG;
                                        withBlock23.BELEGNR = withBlock23.KONTO + "_" + withBlock23.WjMonat.ToString();
                                        withBlock23.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 10 debit comes from field 16 and uses document number
                                // KONTO_10, so the month part can have two digits.
                                if (withBlock4.Soll10 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock24 = buchung;
                                        withBlock24.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock24.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock24.BUCHUNGSSL = "4";
                                        withBlock24.AltKonto = Alt;
                                        withBlock24.KONTO = KONTO;
                                        withBlock24.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock24.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock24.BETRAG = withBlock4.Soll10;
                                        withBlock24.WjMonat = 10;
                                        withBlock24.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock24.WjMonat)).ToShortDateString();
                                        withBlock24.KaldenderJahrMonat = System.DateTime.Parse(withBlock24.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock24.KaldenderJahrJahr = System.DateTime.Parse(withBlock24.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock24.BELEGDATUM = withBlock24.BUCHUNGSDATUMTAG;
                                        withBlock24.BELEGNR = withBlock24.KONTO + "_" + withBlock24.WjMonat.ToString();
                                        withBlock24.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 10 credit comes from field 30 and is posted in fiscal
                                // month 10.
                                if (withBlock4.Haben10 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock25 = buchung;
                                        withBlock25.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock25.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock25.BUCHUNGSSL = "4";
                                        withBlock25.AltKonto = Alt;
                                        withBlock25.KONTO = KONTO;
                                        withBlock25.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock25.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock25.BETRAG = withBlock4.Haben10 * -1D;
                                        withBlock25.WjMonat = 10;
                                        withBlock25.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock25.WjMonat)).ToShortDateString();
                                        withBlock25.KaldenderJahrMonat = System.DateTime.Parse(withBlock25.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock25.KaldenderJahrJahr = System.DateTime.Parse(withBlock25.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock25.BELEGDATUM = withBlock25.BUCHUNGSDATUMTAG;
                                        withBlock25.BELEGNR = withBlock25.KONTO + "_" + withBlock25.WjMonat.ToString();
                                        withBlock25.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 11 debit comes from field 17 and is the last month
                                // posted without the fold for periods 13 and 14.
                                if (withBlock4.Soll11 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock26 = buchung;
                                        withBlock26.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock26.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock26.BUCHUNGSSL = "4";
                                        withBlock26.AltKonto = Alt;
                                        withBlock26.KONTO = KONTO;
                                        withBlock26.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock26.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock26.BETRAG = withBlock4.Soll11;
                                        withBlock26.WjMonat = 11;
                                        withBlock26.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock26.WjMonat)).ToShortDateString();
                                        withBlock26.KaldenderJahrMonat = System.DateTime.Parse(withBlock26.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock26.KaldenderJahrJahr = System.DateTime.Parse(withBlock26.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock26.BELEGDATUM = withBlock26.BUCHUNGSDATUMTAG;
                                        withBlock26.BELEGNR = withBlock26.KONTO + "_" + withBlock26.WjMonat.ToString();
                                        withBlock26.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // The period 11 credit comes from field 31 and is followed only by
                                // the month 12 postings.
                                if (withBlock4.Haben11 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock27 = buchung;
                                        withBlock27.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock27.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock27.BUCHUNGSSL = "4";
                                        withBlock27.AltKonto = Alt;
                                        withBlock27.KONTO = KONTO;
                                        withBlock27.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock27.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        withBlock27.BETRAG = withBlock4.Haben11 * -1D;
                                        withBlock27.WjMonat = 11;
                                        withBlock27.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock27.WjMonat)).ToShortDateString();
                                        withBlock27.KaldenderJahrMonat = System.DateTime.Parse(withBlock27.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock27.KaldenderJahrJahr = System.DateTime.Parse(withBlock27.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock27.BELEGDATUM = withBlock27.BUCHUNGSDATUMTAG;
                                        withBlock27.BELEGNR = withBlock27.KONTO + "_" + withBlock27.WjMonat.ToString();
                                        withBlock27.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // After the fold above, month 12 carries the debit turnover of
                                // periods 12, 13 and 14.
                                if (withBlock4.Soll12 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock28 = buchung;
                                        withBlock28.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock28.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock28.BUCHUNGSSL = "4";
                                        withBlock28.AltKonto = Alt;
                                        withBlock28.KONTO = KONTO;
                                        withBlock28.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock28.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        // Soll12 was already rounded to cents during the fold,
                                        // unlike months 1 to 11, which are posted exactly as
                                        // parsed.
                                        withBlock28.BETRAG = withBlock4.Soll12;
                                        withBlock28.WjMonat = 12;
                                        withBlock28.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock28.WjMonat)).ToShortDateString();
                                        withBlock28.KaldenderJahrMonat = System.DateTime.Parse(withBlock28.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock28.KaldenderJahrJahr = System.DateTime.Parse(withBlock28.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock28.BELEGDATUM = withBlock28.BUCHUNGSDATUMTAG;
                                        withBlock28.BELEGNR = withBlock28.KONTO + "_" + withBlock28.WjMonat.ToString();
                                        withBlock28.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }

                                // Month 12 also carries the credit turnover of periods 12 to 14.
                                if (withBlock4.Haben12 != 0.0D)
                                {
                                    buchung = new Buchung();
                                    unterKonto = new Unterkonto();
                                    {
                                        var withBlock29 = buchung;
                                        withBlock29.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        withBlock29.BUCHUNGSKREIS = buchungsKreis;
                                        withBlock29.BUCHUNGSSL = "4";
                                        withBlock29.AltKonto = Alt;
                                        withBlock29.KONTO = KONTO;
                                        withBlock29.UKONTO_KONTO = UKONTO_KONTO;
                                        withBlock29.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        // Haben12 is the rounded sum of the stored credits of
                                        // periods 12 to 14. Stored values of 40.00 and 10.00 give
                                        // 50.00, which is posted as -50.00.
                                        withBlock29.BETRAG = withBlock4.Haben12 * -1D;
                                        withBlock29.WjMonat = 12;
                                        withBlock29.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(withBlock29.WjMonat)).ToShortDateString();
                                        withBlock29.KaldenderJahrMonat = System.DateTime.Parse(withBlock29.BUCHUNGSDATUMTAG).Month.ToString();
                                        withBlock29.KaldenderJahrJahr = System.DateTime.Parse(withBlock29.BUCHUNGSDATUMTAG).Year.ToString();
                                        withBlock29.BELEGDATUM = withBlock29.BUCHUNGSDATUMTAG;
                                        withBlock29.BELEGNR = withBlock29.KONTO + "_" + withBlock29.WjMonat.ToString();
                                        withBlock29.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                        // This is the last possible posting of the row. Control
                                        // then leaves the try and reaches the shared read at the
                                        // end of the loop body.
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any failure in this row, such as a short row, a bad number or a
                            // non-numeric account in the range check, is passed to ErrorResult
                            // with the line number. Only the answer "OK" moves on to the next
                            // line.
                            if (saldo.ErrorResult(ex, rowID).ToString() == "OK")
                            {
                                // While ErrorResult keeps answering OK, a file full of bad rows is
                                // read through to the end, with one ErrorResult call for each
                                // failed row.
                                text_Saldenliste = sr_Saldenliste.ReadLine();
                                continue;
                            }

                            // Any other answer stops the whole import here. Postings and hint
                            // entries added from earlier rows stay in the lists.
                            return;
                        }

                        // Normal path to the next line. Every early skip above reads its own next
                        // line before continue, because continue bypasses this read.
                        text_Saldenliste = sr_Saldenliste.ReadLine();
                    }
                }
            }
        }
    }
}
