/*
 * Reads a tab-delimited, fixed-width balance list of creditor accounts line by line and turns each
 * account's opening balance and monthly debit and credit totals into individual booking records.
 * For each line, the first field is split out with TextFieldParser, and the old account number is
 * normalised and checked against kontenrahmen_Alt. Ermitteln_Konto_Eindeutig_Personenkonten then
 * maps it to a new account or rejects it. Amounts at fixed column offsets are parsed into a Saldo,
 * periods 13 to 15 are folded into period 12, and one Buchung per non-zero amount is appended to
 * thirdPartyProvidersImport.ListeBuchung. Rejected accounts go to the static hint list on
 * ThirdPartyProvidersImport, and an exception on a line is handed to ErrorResult, whose answer
 * decides whether reading goes on or the method returns.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class Schilling : IThirdPartyProvider
    {
        /// <summary>
        /// The file at path is read with the class's encoding field. faktoren supplies the client
        /// number, the target accounts and the booking dates, and kontenrahmen_Alt decides which
        /// old accounts are left out. The method returns nothing: its whole output is what it
        /// appends to thirdPartyProvidersImport.ListeBuchung and to
        /// ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // BelegNr keeps the value 0 throughout this method and is only handed to ErrorResult;
            // the booking numbers written below are built from account and month instead.
            int BelegNr = 0;

            // The using block closes the reader when the loop ends, and also when the catch block
            // at the end returns early.
            using (var srReader = new StreamReader(path, encoding))
            {
                // The first line is read before the loop. Every path through the body that
                // continues must read the next line itself, otherwise the same line would be
                // processed again and the loop would never end.
                var line = srReader.ReadLine();

                // The loop stops at end of file, where ReadLine gives null, and also at the first
                // empty line, so lines after a blank one are not imported.
                while (!String.IsNullOrEmpty(line))
                {
                    // Fresh objects for each line. This unterkonto is the one passed to the
                    // account mapping, and this buchung only carries the mapping result, because
                    // every booking written below gets its own new Buchung.
                    Saldo saldo = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    // Every booking produced by this method gets BUCHUNGSKREIS 0 from this value.
                    int Wirkungskreis = 0; // ohne Wirkungskreis

                    // These locals hold the mapped account data copied from the mapping buchung,
                    // so the values survive when buchung is replaced by a new object in each
                    // booking block.
                    string AltKonto = string.Empty;
                    string Konto = string.Empty;
                    string UnterKonto = string.Empty;

                    #region Zuweisungen

                    // Only SplittedLine[0] is used below: the whole fixed-width record, account
                    // and all amounts, is expected inside the first tab-separated field.
                    string[] SplittedLine;
                    // The first attempt honours quoted fields, so a tab inside quotes does not
                    // split the record.
                    try
                    {
                        using (var reader = new StringReader(line))
                        {
                            using (var parser = new TextFieldParser(reader))
                            {
                                // Tab is the only delimiter, and FieldType.Delimited makes the
                                // parser split on it rather than on fixed widths.
                                parser.Delimiters = new string[] { "\t" };
                                parser.TextFieldType = FieldType.Delimited;
                                parser.HasFieldsEnclosedInQuotes = true;
                                // ReadFields reads just the single line held by the StringReader.
                                // With quote handling on, quotes that do not pair up make it
                                // throw, which leads to the second attempt below.
                                SplittedLine = parser.ReadFields();
                                parser.Dispose();
                                reader.Dispose();
                                reader.Close();
                            }
                        }
                    }
                    catch (Exception) // weil teils andere Gänsefüßchen
                    {
                        // The retry parses the same line with quote handling switched off, so
                        // quote characters stay as plain text and are stripped by Replace further
                        // down. An exception from this second attempt is not caught here and
                        // leaves the method.
                        using (var reader = new StringReader(line))
                        {
                            using (var parser = new TextFieldParser(reader))
                            {
                                parser.Delimiters = new string[] { "\t" };
                                parser.TextFieldType = FieldType.Delimited;
                                // With this set to false, a double quote in the line no longer
                                // affects splitting; only tabs do.
                                parser.HasFieldsEnclosedInQuotes = false;
                                SplittedLine = parser.ReadFields();
                                parser.Dispose();
                                reader.Dispose();
                                reader.Close();
                            }
                        }
                    }

                    // Everything from the account mapping to the last booking runs in one try. A
                    // failure anywhere on a line, such as a record shorter than the columns read
                    // or an amount that does not parse, goes to the catch at the end instead of
                    // escaping the reader loop.
                    try
                    {
                        // The old account number is the first 8 characters after every double
                        // quote is removed, with trailing spaces cut. A record shorter than 8
                        // characters throws here and goes to the catch.
                        buchung.AltKonto = SplittedLine[0].Replace("\"", "").Substring(0, 8).TrimEnd();

                        // A numeric account number is re-rendered through double to drop leading
                        // zeros, e.g. "00012345" becomes "12345", so the skip check and the
                        // mapping below see "12345". A non-numeric key is left as it is.
                        if (Double.TryParse(buchung.AltKonto, out _))
                        {
                            buchung.AltKonto = Double.Parse(buchung.AltKonto).ToString();
                        }

                        // Skip is decided before mapping, so an excluded account is neither mapped
                        // nor reported in the hint list.
                        bool Skip = false;
                        // A numeric number is passed to SkipKonto_Check as an Int64 string, e.g.
                        // "12345" stays "12345". A non-numeric key is passed unchanged in the else
                        // branch.
                        if (Double.TryParse(buchung.AltKonto, out _))
                        {
                            #region Vom Stamm zu löschende Konten

                            // Personenkonten löschen
                            Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());

                            #endregion // Vom Stamm zu löschende Konten
                        }
                        else
                        {
                            #region Vom Stamm zu löschende Konten

                            // Personenkonten löschen
                            Skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                            #endregion // Vom Stamm zu löschende Konten
                        }
                        // A skipped account produces no bookings and no hint entry. The next line
                        // is read before continue so that the loop advances.
                        if (Skip)
                        {
                            line = srReader.ReadLine();
                            continue;
                        }

                        // The mapping result is stored as a string in buchung.KONTO.
                        // buchung.Abgelehnt and buchung.UKONTO_KONTO are read right after this
                        // call, so they must reflect the mapping by the time it returns.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            // Rejected accounts are collected in the static list on the
                            // ThirdPartyProvidersImport type, not on the instance passed in. The
                            // line yields no bookings.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            line = srReader.ReadLine();
                            continue;
                        } // Einige Konten werden ausgelassen
                        AltKonto = buchung.AltKonto;
                        Konto = buchung.KONTO;
                        UnterKonto = buchung.UKONTO_KONTO;

                        // The mapped account is compared as a string with the three Sv accounts of
                        // faktoren. A match on any one of them drops the whole line, opening
                        // balance included.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                            || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                            || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // bei Kreditoren waren Dauervorschüsse nicht in der Salden-Datei
                            line = srReader.ReadLine();
                            continue;
                        }


                        saldo.EbSoll = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // The opening balance is debit minus credit, rounded to cents. For
                        // example, 100.00 debit and 40.50 credit give 59.50; a credit-heavy
                        // account gives a negative value.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        // Period columns follow in pairs from offset 47, each period 30 characters
                        // after the previous one. Period n debit starts at 47 + 30·(n−1) and its
                        // credit 15 characters later, so period 3 debit is at 107 and its credit
                        // at 122. The last column, period 15 credit, ends at 496, so a shorter
                        // record fails partway through and is handled by the catch.
                        saldo.Soll01 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        saldo.Haben01 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(62, 14).TrimEnd());
                        saldo.Soll02 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        saldo.Haben02 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(92, 14).TrimEnd());
                        saldo.Soll03 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        saldo.Haben03 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(122, 14).TrimEnd());
                        saldo.Soll04 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(152, 14).TrimEnd());
                        saldo.Soll05 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(182, 14).TrimEnd());
                        saldo.Soll06 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(212, 14).TrimEnd());
                        saldo.Soll07 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        saldo.Haben07 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(242, 14).TrimEnd());
                        saldo.Soll08 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(272, 14).TrimEnd());
                        saldo.Soll09 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(302, 14).TrimEnd());
                        saldo.Soll10 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(332, 14).TrimEnd());
                        saldo.Soll11 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(362, 14).TrimEnd());
                        saldo.Soll12 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        saldo.Haben12 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(392, 14).TrimEnd());
                        saldo.Soll13 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        saldo.Haben13 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(422, 14).TrimEnd());
                        saldo.Soll14 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(452, 14).TrimEnd());
                        saldo.Soll15 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        saldo.Haben15 = Convert.ToDouble(SplittedLine[0].Replace("\"", "").Substring(482, 14).TrimEnd());

                        // 13,14 und 15 aufaddieren aud 12
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                        // Periods 13 to 15 are zeroed after being added into period 12 so they are
                        // not counted again. For example, Soll12 10.00, Soll13 5.00, Soll14 0 and
                        // Soll15 2.50 yield Soll12 17.50 and zero in the other three.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Soll15 = 0;

                        // 13,14 und 15 aufaddieren aud 12
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                        // This is the same fold for credits. The booking blocks only cover months
                        // 1 to 12, so amounts from periods 13 to 15 would otherwise get no booking
                        // at all.
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;
                        saldo.Haben15 = 0;

                        // The yearly debit and credit totals cover months 1 to 12 only. After the
                        // fold these already include periods 13 to 15, and each sum is rounded to
                        // cents.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);

                        // JahrBewegung is the net movement of the year: 500.00 debit and 320.00
                        // credit give 180.00. EndSaldo adds the opening balance, so with EbSaldo
                        // 59.50 it comes to 239.50.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // Bookings are only written when the mapping produced a non-empty account.
                        // Otherwise the line ends here with neither a booking nor a hint entry.
                        if (!String.IsNullOrEmpty(Konto))
                        {
                            // A zero opening balance produces no opening booking. A negative one
                            // is booked with its sign as the amount.
                            if (saldo.EbSaldo != 0)
                            {
                                #region EB-Buchung
                                // Each booking block works on its own new Buchung, so fields set
                                // for one booking never carry over into the next one added to the
                                // list.
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                // MANDANT comes from faktoren, so all bookings of one run carry
                                // the same new client number.
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                // Key "7" is set only on the opening-balance booking; all monthly
                                // bookings below use "4".
                                buchung.BUCHUNGSSL = "7";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                // The opening balance is booked against the Neu_Skr_Sv_Kred
                                // account of faktoren, the same account whose own lines were
                                // dropped above. Monthly amounts go against
                                // Neu_Skr_VerrechnungsKonto instead.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                                // The signed opening balance is the amount. A credit balance of
                                // 59.50 is therefore booked as −59.50.
                                buchung.BETRAG = saldo.EbSaldo;
                                // The opening balance is dated in business-year month 1, so it
                                // shares date and BELEGNR with any January bookings of the same
                                // account.
                                buchung.WjMonat = 1;
                                // BuchungsMonat turns the business-year month into a date, stored
                                // as a short date string in the current culture. The next two
                                // lines parse that string back, so formatting and parsing must run
                                // under the same culture for month and year to come out right.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                // Calendar month and year come from the date BuchungsMonat
                                // returns, not from WjMonat. They differ from WjMonat whenever
                                // that date lies in another calendar month.
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                // The document date is always the booking date string itself.
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // The booking number is the mapped account, an underscore and the
                                // business-year month; account 70001 in month 1 gives "70001_1".
                                // Opening, debit and credit bookings of one account and month
                                // share this number.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                // This appends to the instance passed in, unlike the
                                // rejected-account list, which is static.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion EB-Buchung
                            }

                            // January debit: only a non-zero Soll01 creates a booking. It goes on
                            // the mapped account against the clearing account of faktoren, with
                            // key "4" and the monthly carry-forward text.
                            if (saldo.Soll01 != 0)
                            {
                                #region Januar Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                // Key "4" is shared by every monthly booking in this method.
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                // All monthly bookings use Neu_Skr_VerrechnungsKonto as counter
                                // account, so each month's movement is offset in that one account.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Debits keep their sign: Soll01 1200.00 gives BETRAG 1200.00.
                                buchung.BETRAG = saldo.Soll01;
                                // WjMonat is the business-year month. The date, the calendar
                                // fields and BELEGNR below are all derived from it.
                                buchung.WjMonat = 1;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Januar Soll
                            }
                            // The January credit is a separate record and is not netted with the
                            // debit. A month with both amounts yields two bookings with the same
                            // BELEGNR.
                            if (saldo.Haben01 != 0)
                            {
                                #region Januar Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Credits are negated: Haben01 800.00 gives BETRAG −800.00. As a
                                // result, the sum of all bookings of one account equals EbSaldo
                                // plus the year's debits minus its credits, which is EndSaldo up
                                // to rounding.
                                buchung.BETRAG = saldo.Haben01 * (-1);
                                buchung.WjMonat = 1;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Januar Haben
                            }

                            // From here on each month repeats the January pair, and only the
                            // amount and WjMonat change. A field added to one block must be added
                            // to every other block and to the opening booking, or the records will
                            // differ.
                            if (saldo.Soll02 != 0)
                            {
                                #region Februar Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // With WjMonat 2, BELEGNR ends in "_2", and BuchungsMonat(2)
                                // decides the calendar date.
                                buchung.BETRAG = saldo.Soll02;
                                buchung.WjMonat = 2;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Februar Soll
                            }
                            // February credit: skipped when Haben02 is exactly zero.
                            if (saldo.Haben02 != 0)
                            {
                                #region Februar Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Haben02 350.25, for example, becomes BETRAG −350.25.
                                buchung.BETRAG = saldo.Haben02 * (-1);
                                buchung.WjMonat = 2;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Februar Haben
                            }

                            // March debit. As in every month, an amount that parses to exactly 0
                            // creates no booking, while a small non-zero value such as 0.01 does.
                            if (saldo.Soll03 != 0)
                            {
                                #region März Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The amount is used as read, with no rounding beyond the parse.
                                buchung.BETRAG = saldo.Soll03;
                                buchung.WjMonat = 3;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion März Soll
                            }
                            // March credit: its BELEGNR ends in "_3", the same as the March debit.
                            if (saldo.Haben03 != 0)
                            {
                                #region März Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Negated like every credit, so positive credits become negative
                                // amounts.
                                buchung.BETRAG = saldo.Haben03 * (-1);
                                buchung.WjMonat = 3;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion März Haben
                            }

                            // April debit, booked with WjMonat 4. The calendar month stored with
                            // it is whichever month the date from BuchungsMonat(4) falls in.
                            if (saldo.Soll04 != 0)
                            {
                                #region April Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Debit amounts are not sign-checked, so a negative debit column
                                // stays negative here.
                                buchung.BETRAG = saldo.Soll04;
                                buchung.WjMonat = 4;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion April Soll
                            }
                            // April credit: a negative credit column turns into a positive BETRAG
                            // through the negation.
                            if (saldo.Haben04 != 0)
                            {
                                #region April Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Haben04 −15.00 would give BETRAG 15.00.
                                buchung.BETRAG = saldo.Haben04 * (-1);
                                buchung.WjMonat = 4;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion April Haben
                            }

                            // May debit: the amount comes from the column at offset 167.
                            if (saldo.Soll05 != 0)
                            {
                                #region Mai Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The debit stays positive, so the May debit and credit of one
                                // account offset each other when summed.
                                buchung.BETRAG = saldo.Soll05;
                                buchung.WjMonat = 5;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Mai Soll
                            }
                            // May credit: read from offset 182 and negated below.
                            if (saldo.Haben05 != 0)
                            {
                                #region Mai Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Haben05 1000.00 is booked as −1000.00.
                                buchung.BETRAG = saldo.Haben05 * (-1);
                                buchung.WjMonat = 5;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Mai Haben
                            }

                            // June debit: the booking date comes from BuchungsMonat(6), and the
                            // same string is reused as BELEGDATUM.
                            if (saldo.Soll06 != 0)
                            {
                                #region Juni Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Soll06 goes in unchanged, without rounding.
                                buchung.BETRAG = saldo.Soll06;
                                buchung.WjMonat = 6;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Juni Soll
                            }
                            // June credit: skipped when Haben06 is zero. A line with only debits
                            // therefore writes debit bookings alone.
                            if (saldo.Haben06 != 0)
                            {
                                #region Juni Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // This keeps the rule that credits appear as negative amounts.
                                buchung.BETRAG = saldo.Haben06 * (-1);
                                buchung.WjMonat = 6;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Juni Haben
                            }

                            // July debit, read from the column starting at offset 227.
                            if (saldo.Soll07 != 0)
                            {
                                #region Juli Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A debit of 75.30 is booked as 75.30.
                                buchung.BETRAG = saldo.Soll07;
                                buchung.WjMonat = 7;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Juli Soll
                            }
                            // July credit: the counter account is the clearing account, as for
                            // every monthly booking.
                            if (saldo.Haben07 != 0)
                            {
                                #region Juli Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Haben07 75.30 would give −75.30 and cancel a July debit of the
                                // same size when summed.
                                buchung.BETRAG = saldo.Haben07 * (-1);
                                buchung.WjMonat = 7;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Juli Haben
                            }

                            // August debit: WjMonat 8 makes BELEGNR end in "_8".
                            if (saldo.Soll08 != 0)
                            {
                                #region August Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The debit amount is taken as read.
                                buchung.BETRAG = saldo.Soll08;
                                buchung.WjMonat = 8;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion August Soll
                            }
                            // August credit from offset 272, negated below.
                            if (saldo.Haben08 != 0)
                            {
                                #region August Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Haben08 is negated here, as in every credit block.
                                buchung.BETRAG = saldo.Haben08 * (-1);
                                buchung.WjMonat = 8;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion August Haben
                            }

                            // September debit, read from offset 287.
                            if (saldo.Soll09 != 0)
                            {
                                #region September Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A September debit of 2500.00 is booked as 2500.00.
                                buchung.BETRAG = saldo.Soll09;
                                buchung.WjMonat = 9;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion September Soll
                            }
                            // September credit: shares BELEGNR "_9" with the September debit of
                            // the same account.
                            if (saldo.Haben09 != 0)
                            {
                                #region September Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Negated, so 2500.00 credit becomes −2500.00.
                                buchung.BETRAG = saldo.Haben09 * (-1);
                                buchung.WjMonat = 9;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion September Haben
                            }

                            // October debit: BuchungsMonat(10) supplies the date for WjMonat 10.
                            if (saldo.Soll10 != 0)
                            {
                                #region Oktober Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Soll10 is passed through with its sign.
                                buchung.BETRAG = saldo.Soll10;
                                buchung.WjMonat = 10;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Oktober Soll
                            }
                            // October credit, read from offset 332.
                            if (saldo.Haben10 != 0)
                            {
                                #region Oktober Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Haben10 is negated, as in all credit blocks.
                                buchung.BETRAG = saldo.Haben10 * (-1);
                                buchung.WjMonat = 10;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Oktober Haben
                            }

                            // November debit, read from offset 347.
                            if (saldo.Soll11 != 0)
                            {
                                #region November Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The November debit amount is used as read.
                                buchung.BETRAG = saldo.Soll11;
                                buchung.WjMonat = 11;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion November Soll
                            }
                            // November credit: the BELEGNR ends in "_11".
                            if (saldo.Haben11 != 0)
                            {
                                #region November Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Negated before it is stored.
                                buchung.BETRAG = saldo.Haben11 * (-1);
                                buchung.WjMonat = 11;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion November Haben
                            }

                            // December debit: this carries period 12 together with the folded
                            // periods 13 to 15, e.g. 17.50 in the earlier example.
                            if (saldo.Soll12 != 0)
                            {
                                #region Dezember Soll
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // This Soll12 is the folded value computed above, not the raw
                                // period 12 column.
                                buchung.BETRAG = saldo.Soll12;
                                buchung.WjMonat = 12;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Dezember Soll
                            }
                            // December credit: this likewise includes the folded credits of
                            // periods 13 to 15 and is the last booking a line can produce.
                            if (saldo.Haben12 != 0)
                            {
                                #region Dezember Haben
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Wirkungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = AltKonto;
                                buchung.KONTO = Konto; // wegen den verschiedenen Ordnungskriterien aus Kormi
                                buchung.UKONTO_KONTO = UnterKonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // This is the folded Haben12, negated like every other credit.
                                buchung.BETRAG = saldo.Haben12 * (-1);
                                buchung.WjMonat = 12;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                #endregion Dezember Haben
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult receives whichever Buchung was built most recently, either
                        // the mapping object or a partly filled booking, together with BelegNr.
                        // Only the result "OK" lets the import move on to the next line.
                        if (buchung.ErrorResult(ex, BelegNr).ToString() == "OK")
                        {
                            // Bookings already added for the failing line stay in ListeBuchung;
                            // only the rest of that line is lost.
                            line = srReader.ReadLine();
                            continue;
                        }
                        else
                        {
                            // Any other result ends the whole file. The using blocks close the
                            // reader, and everything added for earlier lines stays in
                            // thirdPartyProvidersImport.
                            return;
                        }
                    }
                    #endregion
                    // This is the normal end of a line: read the next one. At end of file,
                    // ReadLine returns null, which ends the loop.
                    line = srReader.ReadLine();
                }
            }
        }
    }
}
