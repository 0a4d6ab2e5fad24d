/*
 * Converts a fixed-width debtor balance list into opening and monthly bookings. Each line is split
 * on tabs by TextFieldParser, but every value is then cut by position from the first field only.
 * The old account number is normalised, checked against the skip list of kontenrahmen_Alt, and
 * mapped to a new account. Skipped lines, rejected mappings and accounts equal to one of the three
 * Neu_Skr_Sv_* values produce no bookings. For every other account, the net opening balance
 * becomes one booking against Neu_Skr_Sv_Deb. Each non-zero monthly debit and credit becomes its
 * own booking against Neu_Skr_VerrechnungsKonto, and all bookings are appended to
 * thirdPartyProvidersImport.ListeBuchung in file order. A failing line goes to
 * Buchung.ErrorResult, whose answer decides whether reading goes on or stops.
 */
using System;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

using Microsoft.VisualBasic.FileIO;




namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class Schilling : IThirdPartyProvider
    {
        /// <summary>
        /// Reads the file at path line by line and returns nothing; its only output is what it
        /// appends to thirdPartyProvidersImport.ListeBuchung and to
        /// ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen. faktoren supplies the Mandant
        /// number, the fixed counter accounts and the booking date for each fiscal month.
        /// kontenrahmen_Alt supplies the skip check and is passed on to the account mapping.
        /// Nothing is cleared before the first line, so running it twice on the same file appends
        /// every booking twice.
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //      Dateiformat
            //Startposition   Länge  Beschreibung
            //0                 8      Kontonummer alpha.

            int iLaufVariableThirdPartyProvidersImport = 0;
            // Wraps the current line so TextFieldParser can read it. It is created anew for each
            // parse attempt and set back to null once that attempt is done, so no reader is
            // carried over to the next line.
            StringReader tempLine;

            // The using block closes the file on every way out of the method, including the early
            // return from the error handler. The text is decoded with the class member encoding.
            // The Substring positions further down count characters after decoding, not bytes.
            using (var sr = new StreamReader(path, encoding))
            {
                // The first line is read before the loop. Every path through the body then reads
                // the next line itself, either at the bottom of the loop or just before a
                // continue.
                var line = sr.ReadLine();
                // The loop ends when ReadLine returns null at end of file, and also at the first
                // empty line. Any rows after a blank line are therefore never read.
                while (!string.IsNullOrEmpty(line))
                {
                    iLaufVariableThirdPartyProvidersImport++;
                    // New Saldo, Buchung and Unterkonto objects for every line keep one account's
                    // values out of the next. The Buchung made here holds the old account, the
                    // mapping result and the rejection flag. The Unterkonto is handed to the
                    // mapping call.
                    Saldo saldo = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    // BUCHUNGSKREIS is 0 for every booking made from this file; no field of the
                    // line sets it.
                    int BuchungsKreis = 0;

                    // These three strings take a copy of the mapping result from the first
                    // Buchung. The booking blocks below replace buchung with fresh objects, and
                    // each of those objects must still get the same old account, new account and
                    // UKONTO_KONTO.
                    string buchungen_KontoAlt = string.Empty;
                    string buchungen_KontoNeu = string.Empty;
                    string buchungen_KontoNeu_UKONTO = string.Empty;

                    //' trennen der Csv-Datei in logische Einheiten(Felder)
                    string[] Feldliste;

                    // The line is first parsed with quote handling. If TextFieldParser throws, for
                    // example a MalformedLineException on a quote it cannot close, the catch
                    // parses the same text again with quotes treated as ordinary characters.
                    try
                    {
                        tempLine = new StringReader(line);

                        using (var MyReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(tempLine))
                        {
                            // Tab is the only delimiter. All values below are cut from
                            // Feldliste[0], so a tab anywhere before the last amount would push
                            // the rest of the record into later fields and shorten the first
                            // field.
                            MyReader.Delimiters = new string[] { "\t" };
                            MyReader.TextFieldType = FieldType.Delimited;
                            // With quote handling on, a field wrapped in double quotes has the
                            // quotes removed and may itself contain tabs.
                            MyReader.HasFieldsEnclosedInQuotes = true;

                            // ReadFields returns the fields of this one line only. The parser sees
                            // nothing but a single-line StringReader, so a quoted field cannot run
                            // on into the next line of the file.
                            Feldliste = MyReader.ReadFields();

                            MyReader.Dispose();
                            tempLine.Dispose();
                            tempLine = null;
                        }
                    }
                    catch (Exception)
                    {
                        // Fallback for a line the quoted parse rejected. A fresh StringReader is
                        // needed because the first one has already been consumed. An exception
                        // thrown in this block is outside the second try, so it leaves the method
                        // instead of reaching ErrorResult.
                        tempLine = new StringReader(line);

                        using (var MyReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(tempLine))
                        {
                            MyReader.Delimiters = new string[] { "\t" };
                            MyReader.TextFieldType = FieldType.Delimited;
                            // Quotes are now kept as data. The Replace calls below remove them
                            // from the first field before any position is cut, so both parse paths
                            // feed the same positions.
                            MyReader.HasFieldsEnclosedInQuotes = false;

                            Feldliste = MyReader.ReadFields();

                            MyReader.Dispose();
                            tempLine.Dispose();
                            tempLine = null;
                        }
                    }


                    try
                    {
                        //   Im  Stamm
                        buchung.AltKonto = Feldliste[0].Replace("\"", "").Substring(0, 8).TrimEnd();

                        double d;
                        // An account that parses as a number is rewritten without leading zeros,
                        // so "00004711" becomes "4711". An account with letters, such as "D4711",
                        // fails the parse and keeps its text. double.TryParse follows the current
                        // culture.
                        if (double.TryParse(buchung.AltKonto, out d))  // versuche in Zahlenwert zu parsen ohne, Trennzeichen       Seite 1_____________
                        {
                            buchung.AltKonto = d.ToString();
                        }

                        //  xxx  Prüfe ob 'Skip Konto' zutrifft (Kz: 0000 0003)
                        bool kontoSkippen = false;

                        double ds;
                        // A numeric account is checked by the Int64 text of its value; for a whole
                        // number such as "4711" this is the text it already holds. Any other
                        // account is checked by its trimmed text as it stands.
                        if (double.TryParse(buchung.AltKonto, out ds))
                        {
                            kontoSkippen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            kontoSkippen = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }


                        if (kontoSkippen)
                        {

                            // The next line must be read here, because continue jumps past the
                            // read at the bottom of the loop. Without it, the same line would be
                            // processed again and again without end.
                            line = sr.ReadLine();
                            continue;
                        }

                        // The mapping call receives faktoren, the old chart and this line's
                        // Unterkonto, and its result becomes KONTO. The code after it reads
                        // Abgelehnt and UKONTO_KONTO from the same Buchung.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        // A rejected mapping produces no bookings for this line. Its Buchung,
                        // holding the old account and the mapping result, goes to the hint list
                        // instead.
                        if (buchung.Abgelehnt)
                        {
                            // The list is reached as
                            // ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen, not
                            // through the thirdPartyProvidersImport parameter that receives the
                            // bookings.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);

                            line = sr.ReadLine();
                            continue;
                        }

                        // The copies are taken only after the skip and rejection checks, so they
                        // always describe an account that passed both. UKONTO_KONTO is copied even
                        // when empty. Only an empty new account stops the bookings further down.
                        buchungen_KontoAlt = buchung.AltKonto;
                        buchungen_KontoNeu = buchung.KONTO;
                        buchungen_KontoNeu_UKONTO = buchung.UKONTO_KONTO;

                        // ignoriere Sachbuchhaltung, kann nicht besonders konvertiert werden 16.10.2018
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // A mapped account equal to any of the three Neu_Skr_Sv_* values gets
                            // no bookings. The test compares text, so it matches only when KONTO
                            // equals the ToString form of one of those values exactly. All three
                            // comparisons run because | does not short-circuit, which makes no
                            // difference here.
                            line = sr.ReadLine();
                            continue;
                        }
                        //    Hole die Werte der Saldenliste
                        //    SALDO
                        saldo.EbSoll = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // The opening balance is debit minus credit, rounded to cents. EbSoll
                        // 1500.00 with EbHaben 250.50 gives 1249.50; EbSoll 0 with EbHaben 80.00
                        // gives -80.00. Rounding strips floating-point residue, so a balance that
                        // should be zero compares equal to 0 in the check below.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                        //    January
                        saldo.Soll01 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        // Period n's debit starts at 47 + 30 × (n − 1), and its credit 15
                        // characters later. January's debit therefore occupies characters 47 to 60
                        // and its credit 62 to 75.
                        saldo.Haben01 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(62, 14).TrimEnd());

                        //    February
                        saldo.Soll02 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        // February: 47 + 30 = 77 for the debit and 92 for the credit. The same
                        // step of 30 continues up to period 15.
                        saldo.Haben02 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(92, 14).TrimEnd());

                        //    March
                        saldo.Soll03 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        // March follows the same step: debit at 107, credit at 122.
                        saldo.Haben03 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(122, 14).TrimEnd());

                        //    April
                        saldo.Soll04 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(152, 14).TrimEnd());

                        //    May
                        saldo.Soll05 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(182, 14).TrimEnd());

                        //    June
                        saldo.Soll06 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(212, 14).TrimEnd());

                        //    July
                        saldo.Soll07 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        // July's credit starts at 47 + 30 × 6 + 15 = 242.
                        saldo.Haben07 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(242, 14).TrimEnd());

                        //    August
                        saldo.Soll08 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(272, 14).TrimEnd());

                        //   September
                        saldo.Soll09 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(302, 14).TrimEnd());

                        //    Oktoder
                        saldo.Soll10 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(332, 14).TrimEnd());

                        //   November
                        saldo.Soll11 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(362, 14).TrimEnd());

                        //   December
                        saldo.Soll12 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        // These are December's own values. The next lines add periods 13 to 15 to
                        // them before any booking is made.
                        saldo.Haben12 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(392, 14).TrimEnd());

                        //   13. Period
                        saldo.Soll13 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        // Periods 13 to 15 are read only so they can be folded into December
                        // below; none of them gets a booking of its own.
                        saldo.Haben13 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(422, 14).TrimEnd());

                        //   14. Period
                        saldo.Soll14 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(452, 14).TrimEnd());

                        //   15. Period
                        saldo.Soll15 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        // Period 15's credit ends at character 495, so after quote removal the
                        // first field needs at least 496 characters. A shorter line throws
                        // ArgumentOutOfRangeException here or earlier, and the line goes to
                        // ErrorResult.
                        saldo.Haben15 = Convert.ToDouble(Feldliste[0].Replace("\"", "").Substring(482, 14).TrimEnd());

                        //    Abgrenzungsperioden auf die Periode 12 addieren
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                        // Zeroing the folded periods leaves each amount in the Saldo exactly once,
                        // inside December.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Soll15 = 0;

                        // Example: Haben12 400.00, Haben13 0, Haben14 35.10 and Haben15 0 give
                        // Haben12 435.10. Debits and credits are folded separately, so December
                        // can still get both a debit row and a credit row.
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;
                        saldo.Haben15 = 0;


                        // An empty new account produces no bookings, even though its amounts have
                        // been parsed. Otherwise the opening row comes first, then the monthly
                        // rows in order, so each account's bookings stay together in ListeBuchung.
                        if (!string.IsNullOrEmpty(buchungen_KontoNeu))
                        {
                            // Only a non-zero net opening balance is booked. EbSoll 500.00 with
                            // EbHaben 500.00 nets to 0 and gives no opening row, even though both
                            // sides were filled.
                            if (saldo.EbSaldo != 0)
                            {
                                //  ------------------------
                                //  Eröffnungsbuchungszeile
                                //  ------------------------
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                // The Mandant number comes from faktoren, not from the file, so
                                // every booking of one run carries the same Mandant_Nummer_Neu.
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                // This is the only place "7" is set; every monthly row below uses
                                // "4". The field therefore separates opening rows from monthly
                                // rows in ListeBuchung.
                                buchung.BUCHUNGSSL = "7";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                // The opening balance is posted against Neu_Skr_Sv_Deb. Accounts
                                // that map to this same value were excluded above, so here it
                                // appears only as the counter side.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();

                                // The signed net balance is used as it is: positive for a debit
                                // balance, negative for a credit balance, for example 1249.50 or
                                // -80.00.
                                buchung.BETRAG = saldo.EbSaldo;
                                // Opening rows are dated in fiscal month 1, the same month as
                                // January's movements.
                                buchung.WjMonat = 1;
                                // The date for the fiscal month comes from faktoren.BuchungsMonat
                                // and is stored as a short date string in the current culture.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                // Calendar month and year are parsed back from that string in the
                                // same culture. They therefore follow the date BuchungsMonat
                                // returned, not the value of WjMonat.
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                // The document date is always the same as the booking date.
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // The document number is the new account, an underscore and the
                                // fiscal month, for example "10005_1". The opening row and
                                // January's debit and credit rows of one account therefore share
                                // one number.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                                // Appended to the parameter's list. The list keeps file order, and
                                // within one account the order is: opening row, then months 1 to
                                // 12 with debit before credit.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                            }

                            //  ------------------------
                            //  Monat 01
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll01 != 0)
                            {
                                // A month's debit and credit are not netted; each non-zero side
                                // becomes its own row. Soll01 300.00 with Haben01 120.00 gives two
                                // rows, +300.00 and -120.00, rather than one row of 180.00.
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                // Monthly movements use "4" and are posted against
                                // Neu_Skr_VerrechnungsKonto instead of the opening counter
                                // account.
                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The debit amount keeps the sign it had in the file and is not
                                // rounded again.
                                buchung.BETRAG = saldo.Soll01;
                                buchung.WjMonat = 1;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // The credit check is independent of the debit check, so a month can
                            // produce zero, one or two rows.
                            if (saldo.Haben01 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Credits are negated so that both sides land on KONTO with
                                // opposite signs: Haben01 120.00 becomes -120.00. A negative
                                // credit in the file, say -15.00, therefore becomes +15.00.
                                buchung.BETRAG = saldo.Haben01 * -1;
                                buchung.WjMonat = 1;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // This gives the same number as the January debit row, for example
                                // "10005_1" for both.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            //  ------------------------
                            //  Monat 02
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll02 != 0)
                            {
                                // A new Buchung for every row keeps each row's fields separate
                                // from the row added just before it.
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll02;
                                // Fiscal month 2 gives this account the document number "10005_2"
                                // and the date BuchungsMonat returns for month 2.
                                buchung.WjMonat = 2;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            if (saldo.Haben02 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // February's credit is negated: Haben02 75.25 becomes -75.25.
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

                            //  ------------------------
                            //  Monat 03
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll03 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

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

                            // A March credit of 0.00 produces no row, because the parsed value is
                            // compared with 0.
                            if (saldo.Haben03 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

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

                            //  ------------------------
                            //  Monat 04
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll04 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                // BuchungsKreis is still the 0 set at the top of the loop, as for
                                // every row of this file.
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll04;
                                buchung.WjMonat = 4;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // April rows get "_4", for example "10005_4". Two old accounts
                                // that map to the same new KONTO produce identical document
                                // numbers for the same month.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            if (saldo.Haben04 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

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

                            //  ------------------------
                            //  Monat 05
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll05 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A May debit of 42.00 becomes a row of 42.00 in fiscal month 5.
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                // AltKonto keeps the normalised old number, for example "4711", so
                                // every row carries the old number alongside the new one.
                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A May credit of 42.00 becomes a row of -42.00, so a month whose
                                // debit and credit are equal still produces two rows.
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

                            //  ------------------------
                            //  Monat 06
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll06 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                // Every monthly row, debit or credit, uses the same counter
                                // account, Neu_Skr_VerrechnungsKonto.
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A June credit of 1000.00 becomes -1000.00.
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

                            //  ------------------------
                            //  Monat 07
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll07 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll07;
                                buchung.WjMonat = 7;
                                // The date is fetched again for every row, so BuchungsMonat is
                                // called once per booking, not once per month.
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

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

                            //  ------------------------
                            //  Monat 08
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll08 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // An August debit of 12.34 becomes a row of 12.34 with document
                                // number "10005_8".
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // An August credit of 12.34 becomes -12.34 under the same
                                // "10005_8".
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

                            //  ------------------------
                            //  Monat 09
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll09 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A September debit of 250.00 becomes a row of 250.00 in fiscal
                                // month 9.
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A September credit of 250.00 becomes -250.00 in fiscal month 9.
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

                            //  ------------------------
                            //  Monat 10
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll10 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                buchung.BETRAG = saldo.Soll10;
                                // WjMonat 10 gives "_10", so document numbers have no fixed width:
                                // "10005_1" sits beside "10005_10".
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // An October credit of 60.00 becomes -60.00 under "10005_10".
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

                            //  ------------------------
                            //  Monat 11
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll11 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A November debit of 5.00 becomes a row of 5.00 with "10005_11".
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
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // A November credit of 5.00 becomes -5.00 with "10005_11".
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

                            //  ------------------------
                            //  Monat 12
                            //  ------------------------

                            //  Eine Artifizielle Buchung mit den Saldenwerden Soll und Haben
                            if (saldo.Soll12 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // December's debit already includes periods 13 to 15. Soll12
                                // 100.00, Soll13 20.00, Soll14 0 and Soll15 5.00 give one row of
                                // 125.00 in fiscal month 12.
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

                            if (saldo.Haben12 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = BuchungsKreis;

                                buchung.BUCHUNGSSL = "4";

                                buchung.AltKonto = buchungen_KontoAlt;
                                buchung.KONTO = buchungen_KontoNeu;
                                buchung.UKONTO_KONTO = buchungen_KontoNeu_UKONTO;

                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The December credit row carries the folded credits in the same
                                // way, so 435.10 becomes -435.10.
                                buchung.BETRAG = saldo.Haben12 * -1;
                                buchung.WjMonat = 12;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                // This is the last possible row for the account. Control then
                                // falls through to the read at the bottom of the loop.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // buchung is whichever Buchung was current when the error occurred. That
                        // is the one from the top of the loop if parsing or mapping failed, or the
                        // latest booking row if a date call failed. Rows already added for this
                        // account stay in ListeBuchung.
                        var str = buchung.ErrorResult(ex, iLaufVariableThirdPartyProvidersImport);

                        // Only the exact text "OK" lets reading go on with the next line; the line
                        // that failed is dropped.
                        if (str.ToString() == "OK")
                        {
                            line = sr.ReadLine();
                            continue;
                        }

                        else
                        {
                            // Any other answer ends the whole run at this line. Bookings from
                            // earlier lines, and any rows of this account added before the
                            // failure, remain in the lists, and the using block closes the file.
                            return;
                        }
                    }

                    // This is the normal step to the next line, reached after an account's rows or
                    // after an empty new account.
                    line = sr.ReadLine();
                }
            }
        }
    }
}
