/*
 * Converts a semicolon-separated trial balance of accounts into booking records for an import. The
 * first line is skipped as a header. Each later line is split into fields and filtered by a period
 * marker, the currency, two excluded digit sequences and the old chart's skip list. It is then
 * mapped to a new account through Buchung's own account-determination call. For each accepted row,
 * a Saldo collects fourteen debit and credit periods, folds periods 13 and 14 into 12, and derives
 * yearly totals; one opening-balance booking and up to twenty-four monthly bookings are then
 * appended to the import's ListeBuchung, while rejected mappings go to a shared hint list and
 * exceptions are handed to Saldo.ErrorResult, which decides whether reading goes on.
 */
using System;
using System.IO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class SageNewClassic : IThirdPartyProvider
    {
        /// <summary>
        /// Reads the file at pathSaldenlisteSachkonten row by row and appends bookings to
        /// thirdPartyProvidersImport.ListeBuchung. When ErrorResult asks to stop, the method
        /// returns early, and bookings already added stay in the list. faktoren supplies the old
        /// account length, the multipliers and ranges for picking the opening-balance offset
        /// account, the offset and clearing accounts, the new client number and the month-to-date
        /// mapping. kontenrahmen_Alt decides which old accounts are skipped and is passed on to the
        /// account mapping.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(string pathSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules, so the file must use a point as its decimal
            // separator: "1234.56" reads as 1234.56. A comma is taken as a group separator, so
            // "1,5" would read as 15. A fixed culture keeps the amounts independent of the
            // machine's regional settings.
            System.Globalization.CultureInfo InvC = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Counts physical rows and is passed to ErrorResult. It is raised before any skip
            // test, so it matches the row's position in the file: the header makes it 1, and the
            // first data row makes it 2.
            Int32 I_ZEILE = 0;

            // Uses the class-level encoding. The using block closes the file on every exit,
            // including the early return from the error handler and an exception escaping from the
            // parsing fallback.
            using (StreamReader srIn = new StreamReader(pathSaldenlisteSachkonten, encoding))
            {
                String ZeileIn = srIn.ReadLine();

                // Reading stops at end of file and also at the first empty row, so rows after a
                // blank line are never processed.
                while (!string.IsNullOrEmpty(ZeileIn))
                {
                    // The first row is treated as a header and skipped unparsed, whatever it
                    // contains.
                    if (I_ZEILE == 0)
                    {
                        I_ZEILE++;
                        ZeileIn = srIn.ReadLine();
                        continue;
                    }
                    else
                    {
                        I_ZEILE++;
                    }

                    // A fresh Saldo per row holds the parsed period amounts; its ErrorResult also
                    // handles any exception thrown for this row.
                    var saldo = new Saldo();

                    // This Buchung only serves to filter and map the account; every stored booking
                    // is a new instance created further down.
                    var buchung = new Buchung();
                    var unterkonto = new Unterkonto();

                    // Nothing in this method changes this value, so every booking it produces
                    // carries BUCHUNGSKREIS 0.
                    Int32 I_BUCHUNGSKREIS = 0;
                    // These hold the mapped old account, new account and sub-account, because
                    // buchung is replaced by a new object for each booking below and the values
                    // must be copied back each time.
                    String S_ALT_KONTO = string.Empty;
                    String S_NEU_KONTO = string.Empty;
                    String S_NEU_UNTERKONTO = string.Empty;

                    String[] Felder;
                    StringReader stringReader;
                    // The first attempt honours double quotes, so a quoted field such as "Bank;
                    // Giro" stays one field. TextFieldParser throws a MalformedLineException when
                    // quoting is broken, and that sends the row to the second attempt.
                    try
                    {
                        using (stringReader = new StringReader(ZeileIn))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader))
                            {
                                tfp.Delimiters = new String[] { ";" };
                                tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                tfp.HasFieldsEnclosedInQuotes = true;

                                Felder = tfp.ReadFields();
                            }
                        }
                        stringReader = null;
                    }
                    catch (Exception)
                    {
                        // The fallback reads the same row with quotes treated as ordinary
                        // characters and splits at every semicolon. Quote marks then stay inside
                        // the fields, which is why each field is later passed through Replace. If
                        // this attempt also throws, the exception is outside the later try and
                        // leaves the method.
                        using (stringReader = new StringReader(ZeileIn))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader))
                            {
                                tfp.Delimiters = new String[] { ";" };
                                tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                tfp.HasFieldsEnclosedInQuotes = false;

                                Felder = tfp.ReadFields();
                            }
                        }
                        stringReader = null;
                    }

                    // Everything from the field checks to adding bookings runs in one try, so a
                    // failing index, conversion or substring in this row goes to the handler at
                    // the end. A row needs at least 36 fields (indexes 0 to 35); a shorter row
                    // throws IndexOutOfRangeException.
                    try
                    {
                        // Rows whose field 5 reads exactly 01 after quotes are removed are skipped
                        // before any account handling.
                        if (Felder[5].Replace("\"", "") == "01")
                        {
                            ZeileIn = srIn.ReadLine();
                            continue;
                        }

                        // Only rows whose currency field is exactly EUR are used; the comparison
                        // is case-sensitive, so "eur" is skipped as well.
                        if (Felder[6].Replace("\"", "") != "EUR")
                        {
                            ZeileIn = srIn.ReadLine();
                            continue;
                        }

                        // Field 0 holds the old account number.
                        buchung.AltKonto = Felder[0].Replace("\"", "");

                        // A numeric account is round-tripped through double to drop leading zeros,
                        // so "004400" becomes "4400". This parse uses the current culture, unlike
                        // the amounts.
                        if (double.TryParse(buchung.AltKonto, out _))
                        {
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto).ToString();
                        }

                        // Cuts the account to the old chart's configured length; with length 4,
                        // "44001" becomes "4400". An account shorter than the length, such as
                        // "440" with length 4, makes Substring throw ArgumentOutOfRangeException.
                        // That exception reaches ErrorResult with this row's counter.
                        buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));

                        // The test is a substring match, so an account is skipped if either digit
                        // sequence appears anywhere in the cut number, not only at its start.
                        if (buchung.AltKonto.Contains("90280") || buchung.AltKonto.Contains("90290"))
                        {
                            ZeileIn = srIn.ReadLine();
                            continue;
                        }

                        bool skipKonto;

                        // A numeric account is normalised through Int64 before the skip check,
                        // while other accounts are checked as they are. Convert.ToInt64 throws on
                        // a value with a fractional part such as "12.5", and that row goes to the
                        // error handler.
                        if (double.TryParse(buchung.AltKonto, out _))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (skipKonto)
                        {
                            ZeileIn = srIn.ReadLine();
                            continue;
                        }

                        // Buchung maps the account to the new chart itself, using faktoren and
                        // kontenrahmen_Alt, and the result is stored as text in KONTO. The
                        // unterkonto passed in is the fresh object created for this row.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        // After mapping, the booking can carry Abgelehnt; such rows are not posted
                        // but are collected for review instead.
                        if (buchung.Abgelehnt)
                        {
                            // This list is reached through the type name, not through the
                            // thirdPartyProvidersImport parameter. Rejected rows from every call
                            // therefore gather in one shared list, while accepted bookings go to
                            // the instance passed in.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);

                            ZeileIn = srIn.ReadLine();
                            continue;
                        }

                        // Snapshot of the values after mapping; UKONTO_KONTO is taken as the
                        // mapping call left it.
                        S_ALT_KONTO = buchung.AltKonto;
                        S_NEU_KONTO = buchung.KONTO;
                        S_NEU_UNTERKONTO = buchung.UKONTO_KONTO;


                        // A row that maps onto one of the three offset accounts used for opening
                        // balances is skipped, so no balances are posted onto those accounts
                        // themselves. The comparison is by string, so KONTO must match the
                        // ToString form of the Faktoren values exactly.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            ZeileIn = srIn.ReadLine();
                            continue;
                        }


                        // Fields 7 to 20 are the fourteen debit periods, read in order into Soll01
                        // to Soll14.
                        saldo.Soll01 = Convert.ToDouble(Felder[7].Replace("\"", ""), InvC);
                        saldo.Soll02 = Convert.ToDouble(Felder[8].Replace("\"", ""), InvC);
                        saldo.Soll03 = Convert.ToDouble(Felder[9].Replace("\"", ""), InvC);
                        saldo.Soll04 = Convert.ToDouble(Felder[10].Replace("\"", ""), InvC);
                        saldo.Soll05 = Convert.ToDouble(Felder[11].Replace("\"", ""), InvC);
                        saldo.Soll06 = Convert.ToDouble(Felder[12].Replace("\"", ""), InvC);
                        saldo.Soll07 = Convert.ToDouble(Felder[13].Replace("\"", ""), InvC);
                        saldo.Soll08 = Convert.ToDouble(Felder[14].Replace("\"", ""), InvC);
                        saldo.Soll09 = Convert.ToDouble(Felder[15].Replace("\"", ""), InvC);
                        saldo.Soll10 = Convert.ToDouble(Felder[16].Replace("\"", ""), InvC);
                        saldo.Soll11 = Convert.ToDouble(Felder[17].Replace("\"", ""), InvC);
                        saldo.Soll12 = Convert.ToDouble(Felder[18].Replace("\"", ""), InvC);
                        saldo.Soll13 = Convert.ToDouble(Felder[19].Replace("\"", ""), InvC);
                        saldo.Soll14 = Convert.ToDouble(Felder[20].Replace("\"", ""), InvC);

                        // Fields 21 to 34 are the credit periods, and each is negated as it is
                        // read; a file value of 250.00 becomes -250 in Haben01.
                        saldo.Haben01 = Convert.ToDouble(Felder[21].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben02 = Convert.ToDouble(Felder[22].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben03 = Convert.ToDouble(Felder[23].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben04 = Convert.ToDouble(Felder[24].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben05 = Convert.ToDouble(Felder[25].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben06 = Convert.ToDouble(Felder[26].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben07 = Convert.ToDouble(Felder[27].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben08 = Convert.ToDouble(Felder[28].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben09 = Convert.ToDouble(Felder[29].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben10 = Convert.ToDouble(Felder[30].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben11 = Convert.ToDouble(Felder[31].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben12 = Convert.ToDouble(Felder[32].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben13 = Convert.ToDouble(Felder[33].Replace("\"", ""), InvC) * (-1);
                        saldo.Haben14 = Convert.ToDouble(Felder[34].Replace("\"", ""), InvC) * (-1);

                        // Periods 13 and 14 are folded into 12 and cleared, so only twelve months
                        // produce bookings. Example: Soll12 100, Soll13 20.5 and Soll14 0.25 give
                        // Soll12 120.75 after rounding to two decimals.
                        saldo.Soll12 = Math.Round((saldo.Soll12 + saldo.Soll13 + saldo.Soll14), 2);
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        // Credit side folded the same way: Haben12 -30, Haben13 -5 and Haben14 0
                        // give Haben12 -35.
                        saldo.Haben12 = Math.Round((saldo.Haben12 + saldo.Haben13 + saldo.Haben14), 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;


                        // Field 35 is the opening balance, kept with its sign.
                        saldo.EbSaldo = Convert.ToDouble(Felder[35].Replace("\"", ""), InvC);

                        // Splits the signed opening balance onto one non-negative side: -800 sets
                        // EbHaben to 800, and 800 sets EbSoll to 800. Zero counts as debit and
                        // sets EbSoll to 0.
                        if (saldo.EbSaldo < 0)
                        {
                            saldo.EbHaben = saldo.EbSaldo * (-1);
                        }
                        else
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }


                        // Year totals use months 1 to 12 only, which already include the folded
                        // periods 13 and 14.
                        saldo.JvkzSoll = Math.Round((saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12), 2);

                        // Because credit months were negated on reading, this total is zero or
                        // negative when the file's credit values are non-negative.
                        saldo.JvkZHaben = Math.Round((saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12), 2);

                        // Subtracting the negative credit total adds it. Example: a debit total of
                        // 500 and credit file values totalling 200 give JvkZHaben -200 and
                        // JahrBewegung 700.
                        saldo.JahrBewegung = Math.Round((saldo.JvkzSoll - saldo.JvkZHaben), 2);
                        // Continuing the example, EbSaldo 100 and JahrBewegung 700 give EndSaldo
                        // 800. These totals stay on the Saldo, while the bookings below use
                        // EbSaldo and the single month values.
                        saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JahrBewegung), 2);


                        // Bookings are created only when the mapping produced a non-empty new
                        // account.
                        if (!string.IsNullOrEmpty(S_NEU_KONTO))
                        {
                            // The opening balance becomes one booking in fiscal month 1, created
                            // only when it is not zero. Its sign is kept in BETRAG, so -800 is
                            // posted as -800 rather than taken from EbSoll or EbHaben.
                            if (saldo.EbSaldo != 0)
                            {
                                // Each booking is a new Buchung, so the list holds a separate
                                // object for each month and side. Only the values saved in the S_
                                // variables carry over.
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                // Every booking carries the new client number from faktoren.
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                // Opening-balance bookings use key 7, and all monthly bookings
                                // below use key 4.
                                buchung.BUCHUNGSSL = "7";

                                // Old, new and sub-account are restored from the snapshot, because
                                // this Buchung starts empty.
                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                // Picks the offset account from the old account number scaled by a
                                // multiplier. Example with made-up settings: old account 1200,
                                // Multiplikator_Sachkonten 10 and Neu_Skr_Bis_Sachkonten 99999
                                // give 12000, which is within range, so Neu_Skr_Sv_Sach is used.
                                // Otherwise the number is scaled with the personal-account
                                // multiplier and tested against the debtor range. Anything outside
                                // both ranges falls to Neu_Skr_Sv_Kred. A non-numeric old account
                                // makes Convert.ToInt64 throw, and the row goes to the error
                                // handler.
                                if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                }
                                else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren && (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                }
                                else
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                }

                                buchung.BETRAG = saldo.EbSaldo;
                                // Opening balances are dated in fiscal month 1, the same month as
                                // the first monthly bookings.
                                buchung.WjMonat = 1;

                                // The booking date is the date BuchungsMonat returns for the
                                // fiscal month, written in the current culture's short date
                                // format.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                // Calendar month and year are read back from that text with
                                // DateTime.Parse. Both directions use the current culture, so the
                                // round trip yields the same date, and the values come from that
                                // date rather than from WjMonat.
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                // The voucher date equals the booking date.
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // The voucher number joins the new account and the fiscal month,
                                // so account 4400 in month 1 gives "4400_1". The opening-balance
                                // booking and both month-1 bookings of one account therefore share
                                // that number.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                                // Each booking is added as soon as it is built. If a later step in
                                // this row throws, the bookings already added for the row stay in
                                // the list.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }


                            // From here, each month gets up to two bookings, debit then credit,
                            // each only when its amount is not zero. The list order is the opening
                            // balance, then month 1 debit, month 1 credit, month 2 debit, and so
                            // on up to month 12 credit.
                            if (saldo.Soll01 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                // Monthly bookings always use the single clearing account from
                                // faktoren, unlike the opening balance, whose offset depends on
                                // the account range.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Debit amounts are posted as read, so a file value of 150.00
                                // gives BETRAG 150.
                                buchung.BETRAG = saldo.Soll01;
                                buchung.WjMonat = 1;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 1 credit, created only when the negated credit value is not
                            // zero.
                            if (saldo.Haben01 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Negating the already negated credit restores the file value:
                                // file 250.00 gives Haben01 -250, which gives BETRAG 250. Debit
                                // and credit bookings both carry the value as it stands in the
                                // file.
                                buchung.BETRAG = saldo.Haben01 * (-1);
                                buchung.WjMonat = 1;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 2 debit. Only the amount source and WjMonat differ from month
                            // 1, so the voucher number ends in _2, for example "4400_2", and the
                            // date is the one BuchungsMonat gives for 2.
                            if (saldo.Soll02 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll02;
                                buchung.WjMonat = 2;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 2 credit: a file value of 75.10 becomes Haben02 -75.1 and is
                            // posted as 75.1.
                            if (saldo.Haben02 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben02 * (-1);
                                buchung.WjMonat = 2;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 3 debit. In every month a zero amount produces no booking, so
                            // an account with movements in only three months yields at most six
                            // monthly bookings.
                            if (saldo.Soll03 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll03;
                                buchung.WjMonat = 3;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 3 credit, posted with WjMonat 3 and a voucher number ending in
                            // _3.
                            if (saldo.Haben03 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben03 * (-1);
                                buchung.WjMonat = 3;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 4 debit. Each month block repeats the same field assignments,
                            // so a change to the booking layout must be made in all twenty-four
                            // monthly blocks and in the opening-balance block.
                            if (saldo.Soll04 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll04;
                                buchung.WjMonat = 4;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 4 credit: a negative credit in the file, such as -12.00, reads
                            // as Haben04 12 and is posted as -12.
                            if (saldo.Haben04 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben04 * (-1);
                                buchung.WjMonat = 4;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 5 debit: a negative debit in the file, such as -40.00, stays
                            // negative in BETRAG.
                            if (saldo.Soll05 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll05;
                                buchung.WjMonat = 5;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 5 credit, dated by the value BuchungsMonat returns for fiscal
                            // month 5.
                            if (saldo.Haben05 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben05 * (-1);
                                buchung.WjMonat = 5;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 6 debit. KaldenderJahrMonat is taken from the date returned
                            // for fiscal month 6, not from the number 6 itself.
                            if (saldo.Soll06 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll06;
                                buchung.WjMonat = 6;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 6 credit; its voucher number ends in _6 and equals the debit
                            // booking's number for the same month.
                            if (saldo.Haben06 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben06 * (-1);
                                buchung.WjMonat = 6;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 7 debit. KaldenderJahrJahr is read from the date returned for
                            // month 7, the same way as the month.
                            if (saldo.Soll07 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll07;
                                buchung.WjMonat = 7;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 7 credit, following the same sign rule as month 1: the posted
                            // amount equals the file value.
                            if (saldo.Haben07 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben07 * (-1);
                                buchung.WjMonat = 7;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 8 debit, posted against the clearing account with WjMonat 8.
                            if (saldo.Soll08 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll08;
                                buchung.WjMonat = 8;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 8 credit; a credit that reads 0.00 in the file gives Haben08 0
                            // (negated zero compares equal to zero) and no booking.
                            if (saldo.Haben08 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben08 * (-1);
                                buchung.WjMonat = 8;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 9 debit, dated by BuchungsMonat(9).
                            if (saldo.Soll09 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll09;
                                buchung.WjMonat = 9;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 9 credit, voucher number ending in _9.
                            if (saldo.Haben09 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben09 * (-1);
                                buchung.WjMonat = 9;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 10 debit; with account 4400 the voucher number becomes
                            // "4400_10".
                            if (saldo.Soll10 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll10;
                                buchung.WjMonat = 10;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 10 credit, posted with WjMonat 10 against the clearing
                            // account.
                            if (saldo.Haben10 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben10 * (-1);
                                buchung.WjMonat = 10;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 11 debit, dated by BuchungsMonat(11).
                            if (saldo.Soll11 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll11;
                                buchung.WjMonat = 11;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 11 credit, voucher number ending in _11.
                            if (saldo.Haben11 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben11 * (-1);
                                buchung.WjMonat = 11;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 12 debit. Soll12 already holds periods 13 and 14, so amounts
                            // from those periods are dated in fiscal month 12; in the folding
                            // example, 120.75 is posted here.
                            if (saldo.Soll12 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll12;
                                buchung.WjMonat = 12;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 12 credit, also folded: Haben12 -35 from the folding example
                            // is posted as 35.
                            if (saldo.Haben12 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = I_BUCHUNGSKREIS;
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = S_ALT_KONTO;
                                buchung.KONTO = S_NEU_KONTO;
                                buchung.UKONTO_KONTO = S_NEU_UNTERKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Haben12 * (-1);
                                buchung.WjMonat = 12;

                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult decides for each exception, given the row's counter. A
                        // result whose text is OK drops the rest of this row and continues with
                        // the next one; any other result ends the whole import at once.
                        if (saldo.ErrorResult(ex, I_ZEILE).ToString() == "OK")
                        {
                            ZeileIn = srIn.ReadLine();
                            continue;
                        }
                        else
                        {
                            // Returning leaves the using block, which closes the file; bookings
                            // and hints already added remain.
                            return;
                        }
                    }

                    // Normal path after a row. Each skip above reads its own next row before
                    // continue, so no row is read twice or missed.
                    ZeileIn = srIn.ReadLine();
                }
            }
        }
    }
}
