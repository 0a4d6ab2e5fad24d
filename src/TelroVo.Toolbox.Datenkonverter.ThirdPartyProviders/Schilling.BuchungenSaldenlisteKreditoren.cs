/*
 * Turns a supplier balance list into import postings, with one input line per account. The first
 * tab-separated field of each line is read as fixed-width text: the account number in its first
 * eight characters, then an opening debit and credit, then fifteen period debit/credit pairs in
 * 14-character slots. Accounts that the old chart skips, that map to one of three special
 * accounts, or that get no subaccount produce nothing. Rejected accounts go to a shared notice
 * list. Every other account gets an opening-balance posting and one posting per non-zero month
 * amount, and ErrorResult decides whether a failed line is passed over or ends the run.
 */
using System;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class Schilling : IThirdPartyProvider
    {

        /// <summary>
        /// Reads the file at path until the end of the file or the first empty line, because the
        /// loop condition treats both alike, so lines after a blank line are never processed.
        /// faktoren supplies the client number, the target and counter accounts and the date for
        /// each business month. kontenrahmen_Alt supplies the skip check and the account mapping.
        /// Postings are appended to thirdPartyProvidersImport.ListeBuchung in file order: for each
        /// account, the opening balance comes first, then the month 1 debit, the month 1 credit,
        /// and so on up to the month 12 credit. The method returns nothing, and its whole result is
        /// what it adds to those lists.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Wraps the text of one line for TextFieldParser. It is disposed and reset to null in
            // both parse paths, so every line, and every retry of a line, gets a fresh reader.
            StringReader sr;
            // Stays 0 for the whole run and is only handed to ErrorResult, together with the
            // exception, when a line fails.
            int result = 0;
            String input;
            // The file is opened with the encoding member of this class. The using block closes it
            // on every way out of the loop, including the early return after a failed line and an
            // exception from the unguarded parse retry.
            using (StreamReader rd = new StreamReader(path, encoding))
            {
                // Priming read. The loop tests input before each pass, so every path through the
                // body must read the next line before looping again; otherwise the same line would
                // be processed forever.
                input = rd.ReadLine();
                while (!String.IsNullOrEmpty(input))
                {

                    // Created fresh for each line so nothing from the previous account carries
                    // over. buchung first carries the old account number through the mapping and
                    // is then replaced by a new object for each posting built further down.
                    Saldo saldo = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    // Never changed in this method, so every posting created here gets
                    // BUCHUNGSKREIS 0.
                    int buchungskreis = 0;
                    // These three locals start empty on every line and are filled only after the
                    // account has passed the skip and rejection checks.
                    string altKonto = string.Empty;
                    string konto = string.Empty;
                    string ukonto = string.Empty;
                    // Stays null only if both parse attempts fail. In that case the exception
                    // leaves the method, because only the second try block routes errors to
                    // ErrorResult.
                    string[] fields = null;

                    try
                    {
                        // The first attempt honours double quotes around fields, so a tab inside a
                        // quoted field does not split it.
                        sr = new StringReader(input);
                        // Only fields[0] is used afterwards. All the fixed-width positions below
                        // therefore count from the start of the first tab-separated field; for a
                        // line without tabs, that is the whole line.
                        var csv = new TextFieldParser(sr);
                        csv.Delimiters = new string[] { "\t" };
                        csv.TextFieldType = FieldType.Delimited;
                        csv.HasFieldsEnclosedInQuotes = true;
                        // ReadFields returns the fields of the single line held by sr. A quote
                        // that does not close properly makes it throw MalformedLineException,
                        // which sends control to the catch block with the same line.
                        fields = csv.ReadFields();
                        csv.Dispose();
                        sr.Dispose();
                        sr = null;
                    }
                    catch (Exception) //Es könnten Anführungszeichen enthalten sein
                    {
                        // The second attempt runs on the same text with quote handling off, so
                        // stray quotes stay inside the fields as ordinary characters. The Replace
                        // calls below strip them before any position is counted.
                        sr = new StringReader(input);
                        var csv = new TextFieldParser(sr);
                        csv.Delimiters = new string[] { "\t" };
                        csv.TextFieldType = FieldType.Delimited;
                        csv.HasFieldsEnclosedInQuotes = false;
                        fields = csv.ReadFields();
                        csv.Dispose();
                        sr.Dispose();
                        sr = null;
                    }

                    try
                    {
                        // The account number is the first eight characters after all double quotes
                        // are removed, with trailing blanks cut off. A first field shorter than
                        // eight characters makes Substring throw, and the catch at the end hands
                        // that to ErrorResult.
                        buchung.AltKonto = fields[0].Replace("\"", "").Substring(0, 8).TrimEnd();

                        // A purely numeric account number is normalised through double so that
                        // leading zeros vanish: "00070001" parses to 70001 and is stored back as
                        // "70001". A value such as "K12" fails the parse and is kept exactly as
                        // read.
                        if(double.TryParse(buchung.AltKonto, out double AltKontoD))
                        {
                            buchung.AltKonto = AltKontoD.ToString();
                        }

                        // The skip check uses a whole-number string when the account is numeric
                        // and the raw text otherwise. For example, "70001" goes through
                        // Convert.ToInt64 and reaches SkipKonto_Check unchanged as "70001".
                        bool bSkip = false;
                        //Bug 11644 02.02.2017 Auszahlungen Ignorieren
                        if (double.TryParse(buchung.AltKonto, out double AltKontoSkip))
                        {
                            // Convert.ToInt64 on a string parses it as an integer. A value that
                            // the double parse accepted but that has a fractional part makes it
                            // throw, and the line then ends in ErrorResult instead of being
                            // checked.
                            bSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            // Non-numeric account numbers are checked as they stand, with trailing
                            // blanks already removed.
                            bSkip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (bSkip)
                        {
                            // Skipped accounts produce neither a posting nor a notice entry. The
                            // next line is read here because continue bypasses the read at the
                            // bottom of the loop.
                            input = rd.ReadLine();
                            continue;
                        }

                        // The mapped account is stored as text in KONTO, and unterkonto is handed
                        // to the mapping as well. Abgelehnt and UKONTO_KONTO are read from buchung
                        // right after this call, so whatever the call leaves there decides both
                        // the rejection and the subaccount.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            // Rejected accounts go to the list held on the
                            // ThirdPartyProvidersImport type, not to the thirdPartyProvidersImport
                            // instance passed in, so every instance shares that notice list. The
                            // rejected Buchung is stored as it is, carrying AltKonto and KONTO.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            input = rd.ReadLine();
                            continue;
                        }

                        // The mapped values are copied into locals because buchung is replaced by
                        // a new object for each posting below and would otherwise lose them.
                        altKonto = buchung.AltKonto;
                        konto = buchung.KONTO;
                        ukonto = buchung.UKONTO_KONTO;
                        //Diese Auslassungen werden ohnehin in der Hashliste, ID25-K, schon erkannt.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // The comparison is between strings, so KONTO must equal the ToString
                            // form of the factor value exactly. Accounts that match produce no
                            // posting and no notice.
                            input = rd.ReadLine();
                            continue;
                        }

                        saldo.EbSoll = Convert.ToDouble(fields[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(fields[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // The signed opening balance is debit minus credit, rounded to cents.
                        // EbSoll 0.00 and EbHaben 1500.00 give -1500.00.
                        saldo.EbSaldo = Math.Round((saldo.EbSoll - saldo.EbHaben), 2);
                        // The debit of month n starts at 47 + 30·(n−1) and its credit 15
                        // characters later: month 1 at 47 and 62, month 12 at 377 and 392, period
                        // 15 at 467 and 482. The field without quotes must therefore be at least
                        // 496 characters long, or Substring throws.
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
                        saldo.Haben15 = Convert.ToDouble(fields[0].Replace("\"", "").Substring(482, 14).TrimEnd());

                        // Periods 13 to 15 are folded into month 12 and then cleared, because the
                        // postings below only cover months 1 to 12. For example, Soll12 200.00,
                        // Soll13 50.00, Soll14 0 and Soll15 10.00 give Soll12 260.00.
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Soll15 = 0;
                        // The same folding applies to credits, so a credit found in period 14
                        // appears in the month 12 credit posting and nowhere else.
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;
                        saldo.Haben15 = 0;
                        // The year totals add only months 1 to 12, which after the folding already
                        // contain periods 13 to 15, so nothing is counted twice.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                        // JahrBewegung is the net movement of the year and EndSaldo the closing
                        // balance. EbSaldo -1500.00, JvkzSoll 1000.00 and JvkZHaben 400.00 give
                        // JahrBewegung 600.00 and EndSaldo -900.00.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                       

                        // Postings are created only when the mapping left a subaccount. Without
                        // one, the line yields no posting and no notice, and the loop moves on to
                        // the read at its end.
                        if (!String.IsNullOrEmpty(ukonto))
                        {
                            //Eb erfassen
                            if (saldo.EbSaldo != 0)
                            {
                                // The opening balance is posted once per account, with the sign as
                                // computed, against faktoren.Neu_Skr_Sv_Kred under key "7". A
                                // balance of exactly zero gets no posting.
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "7";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                // The sign is not flipped here as it is for the monthly credits:
                                // EbSaldo -1500.00 gives BETRAG -1500.00.
                                buchung.BETRAG = saldo.EbSaldo;
                                buchung.WjMonat = 1;
                                // BuchungsMonat(1) yields a date that is turned into a short date
                                // string and parsed back with DateTime.Parse, both in the current
                                // culture, to get the calendar month and year. BELEGDATUM reuses
                                // the same string.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // The document number is the new account plus the business month,
                                // for example "70001_1". The opening posting and the month 1 debit
                                // and credit of the same account therefore share one number.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                // Added to the instance list passed in, unlike rejected accounts,
                                // which go to the list on the type.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                            }

                            if (saldo.Soll01 != 0)
                            {
                                // Monthly debit postings use key "4" and
                                // faktoren.Neu_Skr_VerrechnungsKonto as counter account, while the
                                // opening posting used "7" and faktoren.Neu_Skr_Sv_Kred. Each
                                // block builds a new Buchung, so entries already in the list are
                                // never changed.
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Debits keep their sign from the file: a Soll01 of 320.00 read at
                                // offset 47 gives BETRAG 320.00.
                                buchung.BETRAG = saldo.Soll01;
                                buchung.WjMonat = 1;
                                // Same date path as the opening posting, so both postings of
                                // business month 1 carry identical BUCHUNGSDATUMTAG, BELEGDATUM
                                // and calendar fields.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                // Every monthly posting, debit or credit, carries this same text,
                                // so only the key and the counter account set them apart from the
                                // opening posting.
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                            }

                            // A credit gets its own posting instead of being netted with the debit
                            // of the same month, so a month with both produces two list entries,
                            // debit first.
                            if (saldo.Haben01 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Credits are negated: a Haben01 of 250.00 read at offset 62 gives
                                // BETRAG -250.00. A negative credit in the file would become a
                                // positive amount.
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

                            // Month 2 debit, read at offset 77. A Soll02 of 90.00 on account
                            // "70001" gives BETRAG 90.00 and BELEGNR "70001_2".
                            if (saldo.Soll02 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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

                            // Month 2 credit, read at offset 92 and negated like every credit, so
                            // 40.00 becomes -40.00 on the same document number as the month 2
                            // debit.
                            if (saldo.Haben02 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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

                            // Month 3 debit, read at offset 107. KaldenderJahrMonat holds the
                            // calendar month of whatever date BuchungsMonat(3) returns, while
                            // WjMonat stays 3.
                            if (saldo.Soll03 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 3 credit, read at offset 122. Haben03 of 75.50 gives BETRAG
                            // -75.50 with BELEGNR ending in "_3".
                            if (saldo.Haben03 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 4 debit, read at offset 137. Only a value other than exactly 0
                            // creates the posting, so a slot written as 0,00 or 0.00 adds nothing.
                            if (saldo.Soll04 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll04;
                                buchung.WjMonat = 4;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 4 credit, read at offset 152. It is posted against the same
                            // clearing account as the debits, with a negative amount.
                            if (saldo.Haben04 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 5 debit, read at offset 167. A Soll05 of 1200.00 on account
                            // "70001" gives BETRAG 1200.00 and BELEGNR "70001_5".
                            if (saldo.Soll05 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 5 credit, read at offset 182. A Haben05 of 1200.00 would give
                            // a second entry of -1200.00 alongside the debit, rather than nothing.
                            if (saldo.Haben05 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 6 debit, read at offset 197, with the date from
                            // BuchungsMonat(6).
                            if (saldo.Soll06 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 6 credit, read at offset 212. Its sign is flipped, so the
                            // debit and credit of one month sum to the month's net movement.
                            if (saldo.Haben06 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 7 debit, read at offset 227. Like every posting here, it
                            // copies AltKonto from the locals, so the old account number stays
                            // traceable on each entry.
                            if (saldo.Soll07 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll07;
                                buchung.WjMonat = 7;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                            }

                            // Month 7 credit, read at offset 242. Haben07 of 10.00 gives BETRAG
                            // -10.00 and BELEGNR "70001_7" for account "70001".
                            if (saldo.Haben07 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 8 debit, read at offset 257. BUCHUNGSDATUMTAG and BELEGDATUM
                            // are the same short date string.
                            if (saldo.Soll08 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 8 credit, read at offset 272, negated and booked against
                            // faktoren.Neu_Skr_VerrechnungsKonto.
                            if (saldo.Haben08 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 9 debit, read at offset 287. UKONTO_KONTO is the subaccount
                            // from the mapping, which is always non-empty inside this branch.
                            if (saldo.Soll09 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 9 credit, read at offset 302. Haben09 of 33.33 gives BETRAG
                            // -33.33.
                            if (saldo.Haben09 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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

                            // Month 10 debit, read at offset 317. The document number is
                            // "70001_10" for account "70001", two digits because WjMonat is
                            // written without padding.
                            if (saldo.Soll10 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll10;
                                buchung.WjMonat = 10;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                            }

                            // Month 10 credit, read at offset 332, negated like the other credits.
                            if (saldo.Haben10 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 11 debit, read at offset 347, with the date from
                            // BuchungsMonat(11).
                            if (saldo.Soll11 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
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

                            // Month 11 credit, read at offset 362. The sign rule is the same, so a
                            // Haben11 of 5.00 gives -5.00.
                            if (saldo.Haben11 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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

                            // Month 12 debit, read at offset 377 and already folded with periods
                            // 13 to 15: Soll12 200.00 plus Soll13 50.00 and Soll15 10.00 gives one
                            // posting of 260.00.
                            if (saldo.Soll12 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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

                            // Month 12 credit, read at offset 392 and already folded with periods
                            // 13 to 15, then negated. Credits of 100.00 in month 12 and 20.00 in
                            // period 14 give BETRAG -120.00. This is the last posting written for
                            // the account.
                            if (saldo.Haben12 != 0)
                            {
                                buchung = new Buchung(); unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto;
                                buchung.KONTO = konto;
                                buchung.UKONTO_KONTO = ukonto;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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
                        // ErrorResult receives the exception and result, which is 0. When its
                        // answer prints as "OK", the failed line is dropped and reading goes on.
                        // Otherwise the method returns at once, and the file is closed through the
                        // using block. Postings and notices already added stay in the lists,
                        // including any this failing line added before the exception.
                        if (buchung.ErrorResult(ex, result).ToString() == "OK")
                        {
                            // The read is needed here because continue skips the read at the
                            // bottom of the loop.
                            input = rd.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }

                    }




                    // Normal end of a line: the next line is read, and an empty or missing line
                    // ends the loop.
                    input = rd.ReadLine();
                }
            }//stream reader

        }
    }
}
