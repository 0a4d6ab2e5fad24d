/*
 * Turns each data row of a semicolon-separated balance export into booking records, reading line
 * by line through one StreamReader whose next line is fetched at the end of every path that
 * continues the loop. A row is split by TextFieldParser, filtered, mapped to a new account by
 * Buchung.Ermitteln_Konto_Eindeutig_Personenkonten using kontenrahmen_Alt and the settings in
 * faktoren, and its amounts are gathered into a Saldo. The mapped account values are then copied
 * into a fresh Buchung for every booking added to thirdPartyProvidersImport.ListeBuchung. A
 * running line counter ties parse or conversion errors to Saldo.ErrorResult, whose dialog answer
 * decides whether the import goes on.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using System.Globalization;
using TelroVo.Toolbox.Common.Parameter;
#region SageNewClassic
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class SageNewClassic : IThirdPartyProvider
    {
        /// <summary>
        /// Reads a semicolon-separated debtor balance list and adds bookings to
        /// thirdPartyProvidersImport.ListeBuchung. It writes one opening booking when the opening
        /// balance is non-zero, and up to one debit and one credit booking for each fiscal month 1
        /// to 12. These lines are skipped: column 5 "01", currency other than "EUR", accounts on
        /// the skip list, rejected mappings, and accounts mapping to a Neu_Skr_Sv_* account.
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(string pathSaldenlisteDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Variablen
            // Amounts are parsed with this culture, so "1234.56" reads as 1234.56 whatever the
            // machine's regional settings are.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");
            // Starts at 0 so the first pass of the loop takes the header branch; after that first
            // increment it never returns to 0, so no later line is treated as a header.
            Int64 count = 0;
            // The path is opened as given, so a relative path resolves against the process's
            // current directory.
            var fileName = pathSaldenlisteDebitoren;
            // The reader is opened before the try, so an exception while opening, such as a
            // missing file, leaves the method directly and the finally below never runs. It
            // decodes with the class member encoding, which must match the export's character set
            // for text fields to be read correctly.
            StreamReader readFile = new StreamReader(fileName, encoding);
            // Holds the current line; ReadLine gives null after the last line, which IsNullOrEmpty
            // treats like an empty line.
            String lineStr;
            #endregion
            // Exceptions from ReadLine itself, such as an I/O error partway through the export,
            // are not caught per line and end the method through this try.
            try
            {
                // The header is read here, ahead of the loop, because the while condition needs a
                // line to test before the first pass.
                lineStr = readFile.ReadLine();
                // Reading stops at the first empty line as well as at end of file, so rows after a
                // blank line are never imported. An empty file or an empty first line imports
                // nothing.
                while (!String.IsNullOrEmpty(lineStr))
                {
                    //Die erste Zeile ignorieren
                    if (count == 0)
                    {
                        // The first line is a header and is only counted. From here on, count
                        // matches the file line number used in error messages.
                        count++;
                        // Only the header branch reads here; the data branch reads at its own
                        // exits, so each pass of the loop consumes exactly one line.
                        lineStr = readFile.ReadLine();
                    }
                    else
                    {
                        // Incremented before parsing, so it already holds this line's number if
                        // the error dialog shows it.
                        count++;
                        #region Variablen
                        // A new Saldo per data line keeps amounts from the previous line out of
                        // this one. It is declared before the inner try so the catch can still
                        // call its ErrorResult.
                        Saldo saldo = new Saldo();
                        // This first Buchung carries the old account into the mapping call and
                        // receives its results; it is also the object placed on the rejection list
                        // when the mapping is refused.
                        TelroVo.Toolbox.Common.Parameter.Buchung buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                        // Passed to the mapping call together with buchung, and recreated per line
                        // so no state from an earlier line reaches that call.
                        TelroVo.Toolbox.Common.Parameter.Unterkonto unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                        // buchungsKreis stays 0 for every booking from this method.
                        Int32 buchungsKreis = 0;
                        // Will hold the old account after zero-stripping, truncation and the
                        // optional prefix, exactly as it is copied into every booking of the line.
                        string outLineAltKonto = string.Empty;
                        // Receives the mapped account as text; it can only be empty at the booking
                        // stage if the mapping itself produced an empty string.
                        string outLineKontoErmittelt = string.Empty;
                        // Receives UKONTO_KONTO as the mapping step left it on buchung; this
                        // method never assigns that property itself.
                        string outLineUkonto_Konto = string.Empty;
                        #endregion
                        #region Settings
                        // Declared outside both parse attempts so either branch can assign them
                        // and the field handling below works on one result.
                        StringReader stringReader;
                        string[] stringArray;
                        // Only an exception switches to the unquoted parse; a result with too few
                        // or odd fields is kept and fails later in the per-line try instead.
                        try
                        {
                            // Wrapping the single line in a StringReader makes the parser see one
                            // record, so ReadFields returns exactly this line's fields.
                            stringReader = new StringReader(lineStr);
                            // The first attempt honours quoted fields, so a semicolon inside
                            // quotes stays in one field. If the parser throws on the line, for
                            // example on an unbalanced quote, the catch parses it again with
                            // quotes as plain text. Fields from that pass can still hold quote
                            // characters, which is why every field read below strips them.
                            TextFieldParser parserSaldo = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                            // Only the semicolon separates fields, so a comma inside an amount
                            // such as "1,234.56" stays within that field.
                            parserSaldo.Delimiters = new string[] { ";" };
                            // Delimited mode is what makes the Delimiters setting apply; no field
                            // widths are used.
                            parserSaldo.TextFieldType = FieldType.Delimited;
                            // With quotes honoured, the row "12345";"x;y";"01" yields the three
                            // fields 12345, x;y and 01, and the enclosing quote marks are removed.
                            parserSaldo.HasFieldsEnclosedInQuotes = true;
                            // TrimWhiteSpace keeps its default of true, so spaces around a field
                            // are removed and a value such as " EUR " still passes the currency
                            // check.
                            stringArray = parserSaldo.ReadFields();
                            // The parser is released right after reading, so nothing from this
                            // line's parse is held while the later steps run.
                            parserSaldo.Dispose();
                            // From here on the line text is no longer needed; all further handling
                            // works on stringArray.
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            // This fallback sits outside the try that reports errors per line. An
                            // exception here leaves the method without a dialog, though the
                            // finally still closes the file.
                            stringReader = new StringReader(lineStr);
                            // A new reader is created because the first one may already have been
                            // read partway when the parser threw.
                            TextFieldParser parserSaldo = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                            // Same delimiter and mode as the first attempt; only the quote
                            // handling differs.
                            parserSaldo.Delimiters = new string[] { ";" };
                            parserSaldo.TextFieldType = FieldType.Delimited;
                            // With quotes off, the row "12345";"x;y";"01" splits into four fields,
                            // "12345", "x, y" and "01", so every column after the split moves one
                            // index to the right.
                            parserSaldo.HasFieldsEnclosedInQuotes = false;
                            // ReadFields again sees only this one line, so the result still holds
                            // a single record's fields.
                            stringArray = parserSaldo.ReadFields();
                            parserSaldo.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        #endregion
                        // These lines throw here and go to the catch at the end, which reports the
                        // line by its number: fewer than 36 fields, a non-numeric amount, or an
                        // account shorter than the configured length. Month and currency are
                        // checked before the account is mapped, so skipped lines never reach the
                        // rejection list.
                        try
                        {
                            //Konten mit Beginn Monat 01 überspringen
                            if (stringArray[5].Replace("\"", "")== "01")
                            {
                                // Every skip path reads the next line before `continue`. Without
                                // that read, the loop tests the same line again and never ends,
                                // and any skip added later needs the same read. Column 5 must be
                                // exactly "01" to skip, so "1" does not match.
                                lineStr = readFile.ReadLine();
                                // continue jumps straight to the while test with the line just
                                // read, bypassing the read at the end of the branch.
                                continue;
                            }
                            //nur konten mit Beginn EUR 
                            if(stringArray[6].Replace("\"", "") != "EUR")
                            {
                                // Only an exact, case-sensitive "EUR" in column 6 passes. Lines in
                                // any other currency produce no bookings and no message.
                                lineStr = readFile.ReadLine();
                                // The next line is already in lineStr, so nothing after continue
                                // may read again or a line would be lost.
                                continue;
                            }
                            //Alt-Konto holen
                            buchung.AltKonto = stringArray[0].Replace("\"", "");
                            // Example with a configured length of 5: "00123" becomes "123" here
                            // and then fails the Substring below, so removing leading zeros can
                            // turn a five-character account into an error line.
                            if (Double.TryParse(buchung.AltKonto, out _))
                            {
                                // A numeric account is round-tripped through Double to drop
                                // leading zeros, e.g. "0012345" becomes "12345". This parse uses
                                // the current culture, unlike the amounts below.
                                buchung.AltKonto = Double.Parse(buchung.AltKonto).ToString();
                            }
                            // Keeps only the leading characters up to
                            // Alt_Skr_Laenge_Personenkonten: with a length of 5, "123456" becomes
                            // "12345". An account shorter than that length throws
                            // ArgumentOutOfRangeException and the line goes to the error dialog.
                            // Truncation runs after leading zeros were dropped, so "0012345" is
                            // cut from "12345".
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                            // Kept without the prefix for the counter-account choice, which falls
                            // back to it when the prefixed form is not a whole number.
                            string altKontoOhnePraefix = buchung.AltKonto;
                            // When this flag is off, buchung.AltKonto and altKontoOhnePraefix stay
                            // equal for the rest of the line.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                // The prefix is added after truncation, so it does not count
                                // toward the configured length.
                                buchung.AltKonto = faktoren.Praefix_Debitor + buchung.AltKonto;
                            }
                            //Ueberspringen Konto prüfen
                            bool SkipKonto = false;
                            // A numeric prefix keeps the account numeric: prefix "1" in front of
                            // "2345" gives "12345", and that combined value is the one looked up.
                            if (double.TryParse(buchung.AltKonto, out _))
                            {
                                // Convert.ToInt64 normalises a numeric account, dropping leading
                                // zeros a prefix may bring in, before the skip list is checked. A
                                // value that parses as a double but is not a plain integer, for
                                // example one with a decimal or group separator, makes
                                // Convert.ToInt64 throw.
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                // Non-numeric accounts, for example with a letter prefix, are
                                // checked against the skip list as they stand.
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }
                            // A skipped account leaves no trace: no booking, no rejection entry
                            // and no dialog.
                            if (SkipKonto)
                            {
                                lineStr = readFile.ReadLine();
                                // Same read-ahead-then-continue pattern as the month and currency
                                // skips above.
                                continue;
                            }
                            //Die neue Konto-Nummer ermitteln
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // KONTO has already been assigned from the mapping call even when it
                            // rejects, so the rejected entry carries whatever account the call
                            // returned.
                            if (buchung.Abgelehnt)
                            {
                                // Rejected mappings go to the type-level list
                                // Liste_Hinweis_Konten_Buchungen, not to the import instance
                                // passed in, and produce no bookings.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                // The list entry is the same object the mapping filled, so it
                                // shows the old account with any prefix and the unmapped state of
                                // this line.
                                lineStr = readFile.ReadLine();
                                continue;
                            }
                            // These three values are saved because buchung is replaced by a new
                            // object for every booking written below, and each booking copies them
                            // back in.
                            outLineAltKonto = buchung.AltKonto;
                            outLineKontoErmittelt = buchung.KONTO;
                            outLineUkonto_Konto = buchung.UKONTO_KONTO;
                            //Sachkonten rausnehmen
                            if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                            {
                                // Lines whose new account equals one of the three Neu_Skr_Sv_*
                                // accounts are dropped. Those accounts serve as counter accounts
                                // of the opening bookings below.
                                lineStr = readFile.ReadLine();
                                continue;
                            }
                            //Hole die Daten für die Salden, Soll und Haben vorzeichen beachten
                            saldo.Soll01 = Convert.ToDouble(stringArray[7].Replace("\"", ""), culture);
                            // Debit periods 1 to 14 sit in columns 7 to 20, so period n is read
                            // from column n + 6; period 2 comes from column 8.
                            saldo.Soll02 = Convert.ToDouble(stringArray[8].Replace("\"", ""), culture);
                            saldo.Soll03 = Convert.ToDouble(stringArray[9].Replace("\"", ""), culture);
                            saldo.Soll04 = Convert.ToDouble(stringArray[10].Replace("\"", ""), culture);
                            saldo.Soll05 = Convert.ToDouble(stringArray[11].Replace("\"", ""), culture);
                            saldo.Soll06 = Convert.ToDouble(stringArray[12].Replace("\"", ""), culture);
                            saldo.Soll07 = Convert.ToDouble(stringArray[13].Replace("\"", ""), culture);
                            // Period 8 debit, column 14 by the n + 6 rule.
                            saldo.Soll08 = Convert.ToDouble(stringArray[14].Replace("\"", ""), culture);
                            saldo.Soll09 = Convert.ToDouble(stringArray[15].Replace("\"", ""), culture);
                            saldo.Soll10 = Convert.ToDouble(stringArray[16].Replace("\"", ""), culture);
                            saldo.Soll11 = Convert.ToDouble(stringArray[17].Replace("\"", ""), culture);
                            // Period 12 is read raw here and only later absorbs periods 13 and 14.
                            saldo.Soll12 = Convert.ToDouble(stringArray[18].Replace("\"", ""), culture);
                            // Column 19 holds period 13, which is folded into period 12 below and
                            // never booked on its own.
                            saldo.Soll13 = Convert.ToDouble(stringArray[19].Replace("\"", ""), culture);
                            // Column 20, period 14, is the last debit column; the credit columns
                            // begin right after it.
                            saldo.Soll14 = Convert.ToDouble(stringArray[20].Replace("\"", ""), culture);
                            // Credit columns are negated on reading. A credit exported as -250.00
                            // becomes 250, and a positive credit becomes negative. The monthly
                            // credit bookings negate again, so the booked amount carries the
                            // exported sign.
                            saldo.Haben01 = Convert.ToDouble(stringArray[21].Replace("\"", ""), culture) * -1;
                            // Credit periods 1 to 14 sit in columns 21 to 34, so period n is
                            // column n + 20; this is period 2 from column 22.
                            saldo.Haben02 = Convert.ToDouble(stringArray[22].Replace("\"", ""), culture) * -1;
                            saldo.Haben03 = Convert.ToDouble(stringArray[23].Replace("\"", ""), culture) * -1;
                            saldo.Haben04 = Convert.ToDouble(stringArray[24].Replace("\"", ""), culture) * -1;
                            saldo.Haben05 = Convert.ToDouble(stringArray[25].Replace("\"", ""), culture) * -1;
                            saldo.Haben06 = Convert.ToDouble(stringArray[26].Replace("\"", ""), culture) * -1;
                            saldo.Haben07 = Convert.ToDouble(stringArray[27].Replace("\"", ""), culture) * -1;
                            // Period 8 credit, column 28.
                            saldo.Haben08 = Convert.ToDouble(stringArray[28].Replace("\"", ""), culture) * -1;
                            saldo.Haben09 = Convert.ToDouble(stringArray[29].Replace("\"", ""), culture) * -1;
                            saldo.Haben10 = Convert.ToDouble(stringArray[30].Replace("\"", ""), culture) * -1;
                            saldo.Haben11 = Convert.ToDouble(stringArray[31].Replace("\"", ""), culture) * -1;
                            // Period 12 credit, before periods 13 and 14 are added to it.
                            saldo.Haben12 = Convert.ToDouble(stringArray[32].Replace("\"", ""), culture) * -1;
                            saldo.Haben13 = Convert.ToDouble(stringArray[33].Replace("\"", ""), culture) * -1;
                            // Column 34, period 14 credit, is the last negated column.
                            saldo.Haben14 = Convert.ToDouble(stringArray[34].Replace("\"", ""), culture) * -1;
                            // The opening balance in column 35 is read with its sign and not
                            // negated, so a credit balance exported as -300 stays -300. Any fields
                            // after column 35 are ignored.
                            saldo.EbSaldo = Convert.ToDouble(stringArray[35].Replace("\"", ""), culture);
                            //Monat 13  und 14 = 12
                            saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);
                            // Periods 13 and 14 are folded into period 12 and then zeroed, so they
                            // are booked in month 12 and not counted twice in the sums below.
                            // Example: 100 + 20 + 5 gives Soll12 = 125. Rounding to two decimals
                            // removes binary remainders such as 0.1 + 0.2 = 0.30000000000000004.
                            saldo.Soll13 = 0;
                            saldo.Soll14 = 0;
                            // The credit fold adds the already negated values: credits exported as
                            // -40, -10 and -5 are held as 40, 10 and 5 and give Haben12 = 55.
                            saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);
                            saldo.Haben13 = 0;
                            // After this, periods 13 and 14 hold zero on both sides, so no later
                            // step can book them a second time.
                            saldo.Haben14 = 0;
                            //Eröffnung
                            if (saldo.EbSaldo < 0)
                            {
                                // The opening balance is split by sign into EbSoll or EbHaben,
                                // both non-negative, and zero ends up as EbSoll = 0. The opening
                                // booking itself uses the signed EbSaldo.
                                saldo.EbHaben = saldo.EbSaldo * -1;
                            }
                            else
                            {
                                // A balance of exactly 0 takes this branch, so EbSoll becomes 0
                                // and EbHaben keeps the value a new Saldo starts with.
                                saldo.EbSoll = saldo.EbSaldo;
                            }
                            //JVKZ und End Saldo berechnen
                            saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                            // The sums cover periods 1 to 12 only, which already contain 13 and
                            // 14. Because credits are positive here, the year's movement is debit
                            // minus credit. Example: EbSaldo 1000, debits 500 and credits 200 give
                            // JahrBewegung 300 and EndSaldo 1300.
                            saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                            // Rounded again because the difference of two rounded sums can still
                            // carry a binary remainder.
                            saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                            // EndSaldo stays on the Saldo object; the bookings below take their
                            // amounts from EbSaldo and the monthly fields.
                            saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);
                            // No bookings are written when the mapped account is empty.
                            if (!String.IsNullOrEmpty(outLineKontoErmittelt))
                            {
                                //Eröffnung
                                if (saldo.EbSaldo != 0)
                                {
                                    // A fresh object per booking keeps each list entry
                                    // independent. The saved account values are copied in, and all
                                    // other fields start from their defaults.
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    // Every booking of this method is written to the new client
                                    // number from faktoren, not to a number read from the export.
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    // The opening booking uses key "7", while all monthly bookings
                                    // below use "4", so the two kinds can be told apart by this
                                    // field.
                                    buchung.BUCHUNGSSL = "7";
                                    // The old account here includes the prefix when one was added.
                                    buchung.AltKonto = outLineAltKonto;
                                    // The mapped account, which also forms the first part of
                                    // BELEGNR below.
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    // The counter account depends on the range the scaled old
                                    // account number falls into. The Sachkonten check runs first
                                    // and has no lower bound, so every value up to
                                    // Neu_Skr_Bis_Sachkonten takes the Sachkonten account. The
                                    // debtor range is checked next, and anything else gets the
                                    // creditor account. Each check uses its own multiplier: old
                                    // account 12345 with a multiplier of 10 is compared as 123450.
                                    // An old account with a non-numeric prefix is compared by its
                                    // number without the prefix.
                                    long altKontoNummer;
                                    // long.TryParse is tried on the prefixed account first: prefix
                                    // "1" on "2345" gives 12345 for the range checks, while a
                                    // letter prefix such as "D2345" fails and the unprefixed
                                    // "2345" is used.
                                    if (!long.TryParse(buchung.AltKonto, out altKontoNummer))
                                        altKontoNummer = Convert.ToInt64(altKontoOhnePraefix);
                                    // Example with Multiplikator_Sachkonten 10 and
                                    // Neu_Skr_Bis_Sachkonten 99999: old account 9999 gives 99990
                                    // and takes the Sachkonten account, while 12345 gives 123450
                                    // and moves on to the debtor check.
                                    if (altKontoNummer * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                    {
                                        // The Sachkonten counter account, which is also one of the
                                        // three accounts whose own lines were dropped above.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                    }
                                    else if (altKontoNummer * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && altKontoNummer * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                    {
                                        // Both bounds are inclusive: with a debtor range of 10000
                                        // to 69999 and a multiplier of 1, old accounts 10000 and
                                        // 69999 both take the debtor account.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                    }
                                    else
                                    {
                                        // Reached for any value above the Sachkonten limit that
                                        // falls outside the debtor range, whether below or above
                                        // it, so every opening booking gets a counter account.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                    }
                                    // The amount keeps the sign of the exported opening balance,
                                    // so a credit balance is booked as a negative amount.
                                    buchung.BETRAG = saldo.EbSaldo;
                                    // The opening balance is dated in fiscal month 1, the same
                                    // month as the first monthly bookings.
                                    buchung.WjMonat = 1;
                                    // The date comes from the fiscal month via BuchungsMonat. It
                                    // is written as a short-date string and parsed back with the
                                    // current culture, so both steps must run under the same
                                    // culture. Calendar month and year are taken from that date,
                                    // not from WjMonat.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    // DateTime.Parse reads the string produced just above, so
                                    // under one culture it returns the same day. Month is then
                                    // taken as a plain number without a leading zero, for example
                                    // "3".
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    // The date is parsed a second time rather than reused; the
                                    // year is the calendar year of the date BuchungsMonat gives
                                    // for this fiscal month.
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    // Document date and booking date are the same string.
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // The document number is the new account plus the fiscal
                                    // month, e.g. "12345_3". The opening booking and the month-1
                                    // debit and credit bookings therefore share "12345_1".
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    // Marks the opening booking; the monthly bookings carry a
                                    // different text.
                                    buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                    // Added first for the line, so in ListeBuchung each account's
                                    // opening booking comes before its monthly bookings.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                //Monatsvortraege
                                if (saldo.Soll01 != 0)
                                {
                                    // Each fiscal month yields at most one debit and one credit
                                    // booking against Neu_Skr_VerrechnungsKonto, and a month with
                                    // zero produces nothing. The twenty-four blocks differ only in
                                    // amount field, WjMonat and sign, so a change to one must be
                                    // repeated in all.
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    // Every monthly booking uses the clearing account from
                                    // faktoren as counter account, unlike the range-based choice
                                    // for the opening booking.
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 7 feeds this amount unchanged: a debit of 500.00
                                    // books 500, and a negative debit such as -20 is non-zero and
                                    // books -20.
                                    buchung.BETRAG = saldo.Soll01;
                                    // Fiscal month 1 also drives the booking date through
                                    // BuchungsMonat below.
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // For mapped account 12345 this gives "12345_1", the same
                                    // document number as the opening booking.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    // All twenty-four monthly bookings share this text.
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    // Within a line, bookings are appended month by month in
                                    // ascending order, the debit before the credit of each month.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben01 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Haben01 was negated on reading, and negating again restores
                                    // the exported sign: Haben01 = 250 gives BETRAG -250.
                                    buchung.BETRAG = saldo.Haben01 * -1;
                                    // Fiscal month 1 again, so the debit and the credit of month 1
                                    // share date and document number.
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // With account 12345 this is "12345_1", matching the debit
                                    // booking of the same month.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll02 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 8, unchanged: a debit of 75.5 books 75.5.
                                    buchung.BETRAG = saldo.Soll02;
                                    // Fiscal month 2; with account 12345 the document number
                                    // becomes "12345_2".
                                    buchung.WjMonat = 2;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Tests the negated value, which is zero exactly when the exported
                                // credit is zero.
                                if (saldo.Haben02 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 22 exported as -80 was held as 80 and is negated back
                                    // to -80 here.
                                    buchung.BETRAG = saldo.Haben02 * -1;
                                    buchung.WjMonat = 2;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // The test is exact: a debit of 0.001 is non-zero and produces a
                                // booking of 0.001.
                                if (saldo.Soll03 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 9 is used as parsed and not rounded: "10.005" books
                                    // 10.005, since only the period-12 values are rounded.
                                    buchung.BETRAG = saldo.Soll03;
                                    // Fiscal month 3 for both the date and the document number
                                    // suffix.
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // A credit field of "0.00" is negated to -0.0, which compares
                                // equal to 0, so a month without credits yields no booking.
                                if (saldo.Haben03 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 23 exported as -15.75 becomes 15.75 on reading and
                                    // books -15.75 here.
                                    buchung.BETRAG = saldo.Haben03 * -1;
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll04 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 10, period 4 debit.
                                    buchung.BETRAG = saldo.Soll04;
                                    // Fiscal month 4; with account 12345 the document number is
                                    // "12345_4".
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben04 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Example: column 24 holds 120.40, read as -120.40, and booked
                                    // here as 120.40.
                                    buchung.BETRAG = saldo.Haben04 * -1;
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll05 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 11, period 5 debit, booked with its exported sign.
                                    buchung.BETRAG = saldo.Soll05;
                                    // Fiscal month 5; account 12345 gives document number
                                    // "12345_5".
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben05 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 25 exported as -60 becomes 60 on reading and books
                                    // -60.
                                    buchung.BETRAG = saldo.Haben05 * -1;
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll06 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 12, period 6 debit.
                                    buchung.BETRAG = saldo.Soll06;
                                    // Fiscal month 6; BuchungsMonat(6) supplies the date.
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben06 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 26, period 6 credit, negated back to its exported
                                    // sign.
                                    buchung.BETRAG = saldo.Haben06 * -1;
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll07 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 13, period 7 debit.
                                    buchung.BETRAG = saldo.Soll07;
                                    // Fiscal month 7; account 12345 gives "12345_7".
                                    buchung.WjMonat = 7;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben07 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 27 exported as -1000 becomes 1000 on reading and
                                    // books -1000.
                                    buchung.BETRAG = saldo.Haben07 * -1;
                                    buchung.WjMonat = 7;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll08 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 14, period 8 debit.
                                    buchung.BETRAG = saldo.Soll08;
                                    // Fiscal month 8; BuchungsMonat(8) supplies the date.
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben08 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 28, period 8 credit, negated back to its exported
                                    // sign.
                                    buchung.BETRAG = saldo.Haben08 * -1;
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll09 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 15, period 9 debit.
                                    buchung.BETRAG = saldo.Soll09;
                                    // Fiscal month 9; account 12345 gives "12345_9".
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben09 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 29 exported as 5 becomes -5 on reading and books 5.
                                    buchung.BETRAG = saldo.Haben09 * -1;
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll10 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 16, period 10 debit.
                                    buchung.BETRAG = saldo.Soll10;
                                    // Fiscal month 10; the document number suffix is two digits
                                    // from here on, for example "12345_10".
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben10 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 30, period 10 credit, negated back to its exported
                                    // sign.
                                    buchung.BETRAG = saldo.Haben10 * -1;
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll11 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 17, period 11 debit, the last month not affected by
                                    // the fold.
                                    buchung.BETRAG = saldo.Soll11;
                                    // Fiscal month 11; account 12345 gives "12345_11".
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben11 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Column 31 exported as -33.30 becomes 33.30 on reading and
                                    // books -33.30.
                                    buchung.BETRAG = saldo.Haben11 * -1;
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Tests the folded sum: debits of 0, 20 and -20 in periods 12, 13
                                // and 14 add up to 0 and produce no month-12 debit.
                                if (saldo.Soll12 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Soll12 and Haben12 here include periods 13 and 14.
                                    buchung.BETRAG = saldo.Soll12;
                                    // Fiscal month 12 receives everything from periods 12 to 14,
                                    // dated by BuchungsMonat(12).
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // Account 12345 gives "12345_12" for both the debit and the
                                    // credit of month 12.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben12 != 0)
                                {
                                    buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                                    unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungsKreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = outLineAltKonto;
                                    buchung.KONTO = outLineKontoErmittelt;
                                    buchung.UKONTO_KONTO = outLineUkonto_Konto;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Haben12 holds the folded, negated credits of periods 12 to
                                    // 14: exported -30, -10 and -5 give 45 and book -45.
                                    buchung.BETRAG = saldo.Haben12 * -1;
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    // Last possible booking of the line; the next line is read
                                    // once the per-line try finishes.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                            }
                        }
                        catch (Exception expImport)
                        {
                            // count is the physical line number including the header, so the first
                            // data line is reported as 2. OK moves on to the next line, and any
                            // other choice stops the import. Bookings already added, including
                            // those from the failing line before the exception, stay in the lists.
                            DialogResult print_Result = saldo.ErrorResult(expImport, count);
                            // DialogResult.OK converts to the string "OK"; Cancel, Abort or any
                            // other answer differs and ends the loop.
                            if (print_Result.ToString() == "OK")
                            {
                                // Reads past the failing line; count is raised for the new line at
                                // the top of the next pass, so the numbering stays in step.
                                lineStr = readFile.ReadLine();
                                // continue skips the read at the end of the branch, which would
                                // otherwise drop the line just read.
                                continue;
                            }
                            else
                            {
                                // Leaving the loop here still runs the finally that closes the
                                // file.
                                break;
                            }
                        }
                        // Reached only when no skip or error path has already read the next line.
                        lineStr = readFile.ReadLine();
                    }
                }
            }
            finally
            {
                // The reader is closed on every exit, including an exception from the fallback
                // parse and a stop chosen in the error dialog.
                readFile.Dispose();
            }
        }
    }
}
#endregion
