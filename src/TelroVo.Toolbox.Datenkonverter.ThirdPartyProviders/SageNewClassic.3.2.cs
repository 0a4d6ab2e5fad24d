/*
 * Reads a semicolon-separated balance list of general-ledger accounts and turns each data row into
 * opening-balance and monthly bookings in the new chart of accounts.
 * Buchungen_SaldenlisteSachkonten reads the file line by line and skips the header and filtered
 * rows. It maps the old account number through Buchung.Ermitteln_Konto_Eindeutig_Sachkonten using
 * the Faktoren and the old Kontenrahmen, then fills a Saldo with fourteen debit and fourteen
 * credit period amounts plus an opening balance. From that Saldo it appends one Buchung per
 * non-zero amount to thirdPartyProvidersImport.ListeBuchung, while rejected mappings go to
 * ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen. A failing row is handed to
 * Saldo.ErrorResult, whose answer decides whether reading goes on or stops.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Globalization;
using System.IO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class SageNewClassic : IThirdPartyProvider
    {
        /// <summary>
        /// Appends bookings to thirdPartyProvidersImport.ListeBuchung and returns nothing, so the
        /// caller reads the result from that list afterwards. The file must start with one header
        /// line, and each data row needs at least 36 fields. Field 0 is the account, field 5 is a
        /// filter code, field 6 is the currency, fields 7 to 20 are debit periods 1 to 14, fields
        /// 21 to 34 are credit periods 1 to 14, and field 35 is the opening balance. The faktoren
        /// supply the account length, the new account ranges, the contra accounts and the booking
        /// dates.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(string pathSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Holds the StringReader for the line currently being parsed and is disposed and
            // cleared right after ReadFields, so no reader outlives its own line.
            StringReader tReader;
            // Amounts are parsed with en-US rules no matter what the machine culture is, so
            // "1234.56" reads as 1234.56. A comma counts as a thousands separator here, so a
            // German-style "1234,56" would read as 123456, not as a fraction.
            CultureInfo tCulture = CultureInfo.CreateSpecificCulture("en-US");
            int zeile = 0;
            // The encoding is a member of this class, not a parameter, so the file must use that
            // encoding. The using block closes the file on every exit, including the early return
            // from the error handler.
            using (StreamReader re = new StreamReader(pathSaldenlisteSachkonten, encoding))
            {
                // Priming read, because the loop condition tests the line that has already been
                // read. An empty file gives null here and the loop never runs.
                string aktualisierteZeile = re.ReadLine();

                // The loop stops at end of file (null) and also at the first empty line. Any rows
                // after a blank line are never read.
                while (!string.IsNullOrEmpty(aktualisierteZeile))
                {
                    // The first line is taken as the column header. It is counted so that zeile
                    // stays aligned with file positions, and it is not parsed.
                    if (zeile == 0)
                    {
                        zeile++;
                        aktualisierteZeile = re.ReadLine();
                    }
                    else
                    {
                        // Raised before parsing so that an exception later in this row reports
                        // this row's position, not the previous one.
                        zeile++;
                        // Fresh objects are built for each row, so no amounts or account numbers
                        // carry over from the previous row. saldo is also the object whose
                        // ErrorResult handles this row's failure in the catch below.
                        Saldo saldo = new Saldo();
                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();

                        // Never reassigned, so every booking created by this method gets booking
                        // area 0.
                        int buchungskreis = 0;
                        // The three account numbers are copied out after the mapping step because
                        // the buchung variable is replaced by a new object in each booking block
                        // below and would no longer hold them.
                        string AltKontonummer = string.Empty;
                        string NeuKontonummer = string.Empty;
                        string NeuUnterkontonummer = string.Empty;

                        string[] fields;

                        try
                        {
                            // Each line gets its own StringReader and TextFieldParser, so a
                            // quoting problem stays confined to that line, and ReadFields returns
                            // exactly one record.
                            tReader = new StringReader(aktualisierteZeile);
                            // The first attempt honours double quotes, so a quoted value
                            // containing a semicolon stays one field and the column indexes used
                            // below keep their positions.
                            TextFieldParser parser = new TextFieldParser(tReader)
                            {
                                Delimiters = new string[] { ";" },
                                TextFieldType = FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = true
                            };
                            // With quoted fields enabled, a line whose quotes cannot be matched
                            // makes ReadFields throw, which sends control to the retry without
                            // quote handling.
                            fields = parser.ReadFields();
                            // The parser and reader are released as soon as the fields are in
                            // hand, because the next line gets new ones.
                            parser.Dispose();
                            tReader.Dispose();
                            tReader = null;
                        }
                        catch (Exception)
                        {
                            // The retry treats quotes as ordinary characters. A semicolon inside
                            // quotes now splits the value, which can move the later columns to
                            // other indexes. Quote characters stay in the fields and are stripped
                            // by the Replace calls below. This catch has no try of its own, so an
                            // exception here leaves the method.
                            tReader = new StringReader(aktualisierteZeile);
                            TextFieldParser parser = new TextFieldParser(tReader)
                            {
                                Delimiters = new string[] { ";" },
                                TextFieldType = FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = false
                            };
                            // Splits the line on every semicolon. The fields array stays as
                            // returned, and the processing below is the same for both parse paths.
                            fields = parser.ReadFields();
                            parser.Dispose();
                            tReader.Dispose();
                            tReader = null;
                        }

                        // Everything from row filtering to adding bookings is in one try. A row
                        // with fewer than 36 fields (IndexOutOfRangeException), an unparsable
                        // amount (FormatException) or an account shorter than the configured
                        // length (ArgumentOutOfRangeException) ends up in the catch at the bottom.
                        try
                        {
                            // Rows whose field 5 is exactly "01" after quotes are removed are
                            // skipped before any account work. The next line is read here because
                            // continue bypasses the read at the end of the loop body.
                            if (fields[5].Replace("\"", "") == "01")
                            {
                                aktualisierteZeile = re.ReadLine();
                                continue;
                            }

                            // Only rows whose currency field is exactly "EUR" are kept. The
                            // comparison is ordinal and case-sensitive, so "eur" or " EUR" with a
                            // space are skipped as well.
                            if (fields[6].Replace("\"", "") != "EUR")
                            {
                                aktualisierteZeile = re.ReadLine();
                                continue;
                            } 

                            // The old account number comes from the first column, with quotes
                            // removed.
                            buchung.AltKonto = fields[0].Replace("\"", "");

                            if (double.TryParse(buchung.AltKonto, out _)) { buchung.AltKonto = Convert.ToDouble(buchung.AltKonto).ToString(); }

                            // Keeps only the first Alt_Skr_Laenge_Sachkonten characters. With
                            // length 4, "12000" becomes "1200". An account shorter than the length
                            // throws and goes to the catch, so short numbers are not padded.
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));

                            // The test uses Contains, so these digit sequences match anywhere in
                            // the truncated account. With a configured length of 4, neither
                            // five-character sequence can ever match.
                            if (buchung.AltKonto.Contains("90280") || buchung.AltKonto.Contains("90290"))
                            {
                                aktualisierteZeile = re.ReadLine();
                                continue;
                            }

                            // Defaults to false, so an account is skipped only when
                            // SkipKonto_Check says so.
                            bool skipIt = false;

                            // For a numeric account, the key given to SkipKonto_Check goes through
                            // Int64 and is compared without leading zeros. A numeric value with a
                            // decimal part such as "12.5" passes TryParse, but Convert.ToInt64
                            // throws on it, and that sends the row to the catch.
                            if (double.TryParse(buchung.AltKonto, out _))
                            {
                                skipIt = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                // A non-numeric account is checked against the old chart as it
                                // stands.
                                skipIt = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            // Accounts the old chart marks for skipping produce neither bookings
                            // nor a rejection entry.
                            if (skipIt)
                            {
                                aktualisierteZeile = re.ReadLine();
                                continue;
                            }

                            //ermittle [ KONTO ]
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren,
                                                                                         kontenrahmen_Alt,
                                                                                         unterkonto).ToString();
                            // Ermitteln_Konto_Eindeutig_Sachkonten has just been given faktoren,
                            // the old chart and this row's unterkonto, and its result was stored
                            // in KONTO. When the same call marks the booking as rejected, the row
                            // goes only to the rejection list and nothing is posted for it.
                            if (buchung.Abgelehnt)
                            {
                                // The rejected booking is collected in
                                // Liste_Hinweis_Konten_Buchungen, not in the ListeBuchung of the
                                // thirdPartyProvidersImport parameter, so it is reported but never
                                // turned into postings.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                aktualisierteZeile = re.ReadLine();
                                continue;
                            }

                            // The account numbers are read from the booking after the mapping
                            // call, so whatever that call left in KONTO and UKONTO_KONTO is copied
                            // into every booking this row creates.
                            AltKontonummer = buchung.AltKonto;
                            NeuKontonummer = buchung.KONTO;
                            NeuUnterkontonummer = buchung.UKONTO_KONTO;

                            // The new account is compared as a string against the three Sv
                            // accounts. These are the same accounts used as contra accounts for
                            // the opening-balance bookings below, and a row mapped onto any of
                            // them creates no bookings.
                            if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                                || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                                || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()
                               )
                            {
                                //muss ignoriert werden
                                aktualisierteZeile = re.ReadLine();
                                continue;
                            }

                            //füllen Saldo
                            saldo.Soll01 = Convert.ToDouble(fields[7].Replace("\"", ""), tCulture);
                            // Debit period n is read from field n + 6, so period 2 comes from
                            // field 8 and period 14 from field 20. An empty or non-numeric value
                            // throws FormatException, and the whole row then goes to the catch
                            // before any booking exists.
                            saldo.Soll02 = Convert.ToDouble(fields[8].Replace("\"", ""), tCulture);
                            saldo.Soll03 = Convert.ToDouble(fields[9].Replace("\"", ""), tCulture);
                            saldo.Soll04 = Convert.ToDouble(fields[10].Replace("\"", ""), tCulture);
                            saldo.Soll05 = Convert.ToDouble(fields[11].Replace("\"", ""), tCulture);
                            saldo.Soll06 = Convert.ToDouble(fields[12].Replace("\"", ""), tCulture);
                            saldo.Soll07 = Convert.ToDouble(fields[13].Replace("\"", ""), tCulture);
                            saldo.Soll08 = Convert.ToDouble(fields[14].Replace("\"", ""), tCulture);
                            saldo.Soll09 = Convert.ToDouble(fields[15].Replace("\"", ""), tCulture);
                            saldo.Soll10 = Convert.ToDouble(fields[16].Replace("\"", ""), tCulture);
                            saldo.Soll11 = Convert.ToDouble(fields[17].Replace("\"", ""), tCulture);
                            saldo.Soll12 = Convert.ToDouble(fields[18].Replace("\"", ""), tCulture);
                            saldo.Soll13 = Convert.ToDouble(fields[19].Replace("\"", ""), tCulture);
                            saldo.Soll14 = Convert.ToDouble(fields[20].Replace("\"", ""), tCulture);

                            // Credit period n is read from field n + 20 and is stored negated. A
                            // source value of "40.00" becomes -40 in Haben01, which is why the
                            // credit bookings further down multiply by -1 again.
                            saldo.Haben01 = Convert.ToDouble(fields[21].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben02 = Convert.ToDouble(fields[22].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben03 = Convert.ToDouble(fields[23].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben04 = Convert.ToDouble(fields[24].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben05 = Convert.ToDouble(fields[25].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben06 = Convert.ToDouble(fields[26].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben07 = Convert.ToDouble(fields[27].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben08 = Convert.ToDouble(fields[28].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben09 = Convert.ToDouble(fields[29].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben10 = Convert.ToDouble(fields[30].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben11 = Convert.ToDouble(fields[31].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben12 = Convert.ToDouble(fields[32].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben13 = Convert.ToDouble(fields[33].Replace("\"", ""), tCulture) * -1;
                            saldo.Haben14 = Convert.ToDouble(fields[34].Replace("\"", ""), tCulture) * -1;

                            // Periods 13 and 14 are folded into period 12 and rounded to cents.
                            // For example, 10 + 5 + 2.5 gives 17.5. Then both are set to zero, so
                            // they are not counted twice in the annual totals and only twelve
                            // monthly debit bookings can result.
                            saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);
                            saldo.Soll13 = 0;
                            saldo.Soll14 = 0;

                            // Same folding for the credit side, where the values are already
                            // negative. For example, -10 + -5 + 0 gives -15 in Haben12, and
                            // Haben13 and Haben14 are reset to zero.
                            saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);
                            saldo.Haben13 = 0;
                            saldo.Haben14 = 0;

                            // The opening balance from field 35 keeps its sign. A positive value
                            // is treated as the debit side and a negative value as the credit side
                            // below.
                            saldo.EbSaldo = Convert.ToDouble(fields[35].Replace("\"", ""), tCulture);

                            // The balance is split by sign. A value of -250 gives EbHaben 250 and
                            // leaves EbSoll untouched. A value of zero goes to the else branch and
                            // sets EbSoll to 0.
                            if (saldo.EbSaldo < 0)
                            {
                                saldo.EbHaben = saldo.EbSaldo * -1;
                            }
                            else
                            {
                                saldo.EbSoll = saldo.EbSaldo;
                            }

                            // Annual debit total over periods 1 to 12, after periods 13 and 14
                            // were folded into 12, rounded to two decimals.
                            saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                            // Annual credit total. It is negative for positive source credits
                            // because each Haben value was negated: source credits of 40 and 60
                            // give -100.
                            saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                            // Debits minus the negated credits, computed as written. With a debit
                            // total of 100 and source credits of 40, this gives 100 - (-40) = 140.
                            saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                            // Closing balance as opening balance plus movement. For example,
                            // EbSaldo 250 and JahrBewegung 140 give 390, rounded to cents.
                            saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                            // Bookings are only created when the mapping produced a new account
                            // number. Below, each non-zero amount yields one booking and each zero
                            // amount yields none, so a row whose amounts are all zero adds nothing
                            // to ListeBuchung.
                            if (!string.IsNullOrEmpty(NeuKontonummer))
                            {
                                // EB-Saldo

                                if (saldo.EbSaldo != 0)
                                {
                                    // A new Buchung is created for each posting because
                                    // ListeBuchung stores references. Reusing one object would
                                    // change the entries already added. The fresh unterkonto is
                                    // not passed to any call in this block.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    // Every booking of this row gets the client number of the new
                                    // system from faktoren.
                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    // Key "7" marks the opening-balance booking, while the monthly
                                    // bookings below use "4".
                                    buchung.BUCHUNGSSL = "7";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;

                                    // The contra account is chosen from the old account's range.
                                    // The old number is scaled by the general-ledger multiplier
                                    // and compared with the upper limit of the new general-ledger
                                    // range. For example, "1200" times 10 gives 12000, which falls
                                    // in this branch if Neu_Skr_Bis_Sachkonten is at least 12000.
                                    // A non-numeric AltKonto makes Convert.ToInt64 throw, and this
                                    // happens before the row has added any booking.
                                    if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                                    {
                                        // Accounts inside the general-ledger range are balanced
                                        // against the general-ledger Sv account.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();


                                    }
                                    else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren && (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                                    {
                                        // Only reached above the general-ledger limit. The
                                        // personal-account multiplier is used, and both debitor
                                        // bounds are inclusive. A scaled value inside them takes
                                        // the debitor Sv account.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                    }
                                    else
                                    {
                                        // Every other case takes the creditor Sv account,
                                        // including scaled values that lie between the
                                        // general-ledger limit and the start of the debitor range.
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                    }

                                    // The signed opening balance is booked as it is, not EbSoll or
                                    // EbHaben, so a credit opening balance of -250 becomes BETRAG
                                    // -250.
                                    buchung.BETRAG = saldo.EbSaldo;
                                    // The opening balance is always dated in fiscal month 1.
                                    buchung.WjMonat = 1;
                                    // BuchungsMonat turns the fiscal month into a date, which is
                                    // stored as a short date string in the current culture.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    // The stored string is parsed back with the same current
                                    // culture to get the calendar month and year. These are kept
                                    // separately from WjMonat, which stays the fiscal-period
                                    // number.
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    // The document date is simply the booking date.
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // The document number is the new account plus the fiscal
                                    // month. Account 12000 gives "12000_1", a number the month-1
                                    // debit and credit bookings of the same account share.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                    // Added to the list passed in, after all fields are set. An
                                    // exception in a later block of this row leaves this booking
                                    // in the list.
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // SOLL 01

                                if (saldo.Soll01 != 0)
                                {
                                    // Month-1 debit movement, taken from field 7. The block runs
                                    // only when the amount is non-zero.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    // Every monthly booking uses the clearing account from
                                    // faktoren as its contra account, unlike the range-based
                                    // choice for the opening balance.
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The debit amount is booked with its parsed sign. 120.5 in
                                    // field 7 becomes BETRAG 120.5.
                                    buchung.BETRAG = saldo.Soll01;
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // For account 12000 this gives "12000_1", the same number as
                                    // the opening-balance booking of that account.
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 01

                                if (saldo.Haben01 != 0)
                                {
                                    // Month-1 credit movement, taken from field 21. It is tested
                                    // on the negated value, which is non-zero exactly when the
                                    // source value is non-zero.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The second negation restores the source sign. Field 21
                                    // "40.00" was stored as -40 and is booked as BETRAG 40.
                                    buchung.BETRAG = saldo.Haben01 * -1;
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // Debit and credit bookings of the same month share the
                                    // document number, here for example "12000_1".
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // SOLL 02

                                if (saldo.Soll02 != 0)
                                {
                                    // Month-2 debit movement, taken from field 8.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Booked with the parsed sign, so a negative source value in
                                    // field 8 stays negative.
                                    buchung.BETRAG = saldo.Soll02;
                                    // Fiscal month 2 feeds the date, calendar month and document
                                    // number below, giving for example "12000_2".
                                    buchung.WjMonat = 2;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 02

                                if (saldo.Haben02 != 0)
                                {
                                    // Month-2 credit movement, taken from field 22.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The stored value -Haben02 is negated back, so a source value
                                    // of 75 in field 22 is booked as 75.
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

                                // SOLL 03

                                if (saldo.Soll03 != 0)
                                {
                                    // Month-3 debit movement, taken from field 9.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll03;
                                    // Fiscal month 3. The date comes from BuchungsMonat(3), and
                                    // the document number becomes, for example, "12000_3".
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 03

                                if (saldo.Haben03 != 0)
                                {
                                    // Month-3 credit movement, taken from field 23.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The amount is the source value from field 23, restored by
                                    // negating the stored negative value.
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

                                // SOLL 04

                                if (saldo.Soll04 != 0)
                                {
                                    // Month-4 debit movement, taken from field 10.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll04;
                                    // Fiscal month 4 goes into the date and the document number,
                                    // for example "12000_4".
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 04

                                if (saldo.Haben04 != 0)
                                {
                                    // Month-4 credit movement, taken from field 24.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The source value from field 24 is booked with its original
                                    // sign after the double negation.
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

                                // SOLL 05

                                if (saldo.Soll05 != 0)
                                {
                                    // Month-5 debit movement, taken from field 11.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll05;
                                    // Fiscal month 5, giving document number "12000_5" for account
                                    // 12000.
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 05

                                if (saldo.Haben05 != 0)
                                {
                                    // Month-5 credit movement, taken from field 25.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // The double negation returns the value of field 25 as it
                                    // appeared in the file.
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

                                // SOLL 06

                                if (saldo.Soll06 != 0)
                                {
                                    // Month-6 debit movement, taken from field 12.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll06;
                                    // Fiscal month 6, giving for example "12000_6".
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 06

                                if (saldo.Haben06 != 0)
                                {
                                    // Month-6 credit movement, taken from field 26.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Field 26 is restored to its source sign. A source value of
                                    // -3 was stored as 3 and is booked as -3.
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

                                // SOLL 07

                                if (saldo.Soll07 != 0)
                                {
                                    // Month-7 debit movement, taken from field 13.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll07;
                                    // Fiscal month 7, giving for example "12000_7".
                                    buchung.WjMonat = 7;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 07

                                if (saldo.Haben07 != 0)
                                {
                                    // Month-7 credit movement, taken from field 27.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Booked as the source value of field 27.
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

                                // SOLL 08

                                if (saldo.Soll08 != 0)
                                {
                                    // Month-8 debit movement, taken from field 14.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll08;
                                    // Fiscal month 8, giving for example "12000_8".
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 08

                                if (saldo.Haben08 != 0)
                                {
                                    // Month-8 credit movement, taken from field 28.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Booked as the source value of field 28 after negating the
                                    // stored amount.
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

                                // SOLL 09

                                if (saldo.Soll09 != 0)
                                {
                                    // Month-9 debit movement, taken from field 15.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll09;
                                    // Fiscal month 9, giving for example "12000_9".
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 09

                                if (saldo.Haben09 != 0)
                                {
                                    // Month-9 credit movement, taken from field 29.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Booked as the source value of field 29.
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

                                // SOLL 10

                                if (saldo.Soll10 != 0)
                                {
                                    // Month-10 debit movement, taken from field 16.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll10;
                                    // Fiscal month 10. The document number has two digits here:
                                    // "12000_10".
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 10

                                if (saldo.Haben10 != 0)
                                {
                                    // Month-10 credit movement, taken from field 30.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Booked as the source value of field 30.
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

                                // SOLL 11

                                if (saldo.Soll11 != 0)
                                {
                                    // Month-11 debit movement, taken from field 17.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BETRAG = saldo.Soll11;
                                    // Fiscal month 11, giving for example "12000_11".
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 11

                                if (saldo.Haben11 != 0)
                                {
                                    // Month-11 credit movement, taken from field 31.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Booked as the source value of field 31.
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

                                // SOLL 12

                                if (saldo.Soll12 != 0)
                                {
                                    // Month-12 debit movement. Because of the folding above, this
                                    // is fields 18, 19 and 20 combined, so a row with only a
                                    // period-13 amount still produces this booking.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Already rounded to cents during the folding. For example, 10
                                    // + 5 + 2.5 gives BETRAG 17.5.
                                    buchung.BETRAG = saldo.Soll12;
                                    // Fiscal month 12 is the last period this method posts to,
                                    // giving for example "12000_12".
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // HABEN 12

                                if (saldo.Haben12 != 0)
                                {
                                    // Month-12 credit movement, combining fields 32, 33 and 34
                                    // through the folding above.
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = buchungskreis;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = AltKontonummer;
                                    buchung.KONTO = NeuKontonummer;
                                    buchung.UKONTO_KONTO = NeuUnterkontonummer;
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    // Negating the folded sum gives the combined source credits.
                                    // For example, stored -15 from source values 10 and 5 is
                                    // booked as 15.
                                    buchung.BETRAG = saldo.Haben12 * -1;
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // ErrorResult receives the exception and the row's file position and
                            // returns a result that is compared as a string. Bookings this row
                            // added before the failure stay in ListeBuchung.
                            string message = saldo.ErrorResult(ex, zeile).ToString();

                            // "OK" skips to the next line. Any other answer leaves the method at
                            // once, so the remaining lines are not read, while bookings from
                            // earlier rows are kept and the using block closes the file.
                            if (message == "OK") { aktualisierteZeile = re.ReadLine(); continue; } else { return; }
                        }

                        // Normal advance after a row that went through the whole try. Every skip
                        // path and the "OK" error path read their own next line before continue,
                        // so each path advances exactly one line.
                        aktualisierteZeile = re.ReadLine();
                    }
                }
            }
        }
    }
}
