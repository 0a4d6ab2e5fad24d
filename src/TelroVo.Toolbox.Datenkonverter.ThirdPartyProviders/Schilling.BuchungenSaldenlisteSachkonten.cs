/*
 * Turns a trial balance of general-ledger accounts into postings for the new chart of accounts.
 * The file is tab-separated, and the first field of each line holds a fixed-width record. Each
 * line is split into fields, and its old account number is normalized and checked against the old
 * chart's skip list. The account is then mapped to a new one, and the line is dropped if the
 * mapping rejects it or if it lands on one of the three automatic accounts. Amounts are cut from
 * fixed character offsets, periods 13 to 15 are added into period 12, and each non-zero value
 * becomes one posting in the import's booking list. A failing line is handed to the posting's
 * error handler, which decides whether the import continues with the next line or stops.
 */
using System;
using System.IO;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class Schilling : IThirdPartyProvider
    {
        /// <summary>
        /// Reads the file at path with the class's encoding field and fills two collections.
        /// Accepted postings go to thirdPartyProvidersImport.ListeBuchung, and rejected mappings go
        /// to the static ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen. faktoren
        /// supplies the new client number, the three automatic account numbers, the clearing
        /// account and the fiscal-month-to-date mapping. kontenrahmen_Alt supplies the skip check
        /// and the mapping. Nothing is returned, and an early return keeps everything already added
        /// to both lists.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Stays 0 throughout; it is handed unchanged to ErrorResult for every failing line.
            int Errorresult = 0;
            // The using block closes the reader on every exit, including the early return from the
            // error handler at the bottom.
            using (var reader = new StreamReader(path, encoding))
            {
                // Priming read. The loop body must read the next line before every continue and at
                // its end; a path that skipped the read would process the same line again forever.
                string line = reader.ReadLine();
                // Stops at end of file only. An empty line is passed over and reading goes on with
                // the next line. A line made only of spaces is not empty and goes through parsing.
                while (line != null)
		  {
                    if (line.Length == 0)
                    {
                        line = reader.ReadLine();
                        continue;
                    }

                    // Fresh objects for every input line. buchung first carries the account
                    // mapping and is later replaced by a new object for each posting.
                    Saldo saldo = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto ukonto = new Unterkonto();
                    // Every posting created by this method gets booking circle 0.
                    int Buchungskreis = 0;

                    // These hold the mapping result because the variable buchung is reassigned for
                    // each posting below, which would otherwise lose the mapped values.
                    string altkonto = string.Empty;
                    string neukonto = string.Empty;
                    string ukonto_KONTO = string.Empty;
                    // Only buffer[0] is used later. The whole fixed-width record is expected in
                    // the first tab-separated field, and anything after a tab is ignored.
                    string[] buffer = null;

                    #region ReadFields
                    // The first attempt honours quoted fields, so a tab inside quotes does not
                    // split the record. When quotes cannot be parsed, for example an opening quote
                    // without a closing one, TextFieldParser throws a MalformedLineException. The
                    // catch then parses the same line again and treats quotes as ordinary
                    // characters.
                    try
                    {
                        using (StringReader input = new StringReader(line))
                        using (var parser = new TextFieldParser(input))
                        {
                            // TrimWhiteSpace keeps its default of true, so leading and trailing
                            // blanks of each field are removed. The fixed offsets used below
                            // therefore count from the first non-blank character of the record.
                            parser.Delimiters = new string[] { "\t" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = true;
                            buffer = parser.ReadFields();
                        }
                    }
                    catch (Exception)
                    {
                        // This second parse sits outside the main try, so if it also throws, the
                        // exception leaves the method and ErrorResult is never consulted.
                        using (StringReader input = new StringReader(line))
                        using (var parser = new TextFieldParser(input))
                        {
                            parser.Delimiters = new string[] { "\t" };
                            parser.TextFieldType = FieldType.Delimited;
                            // With quote handling off, quote characters stay in the field text;
                            // Replace strips them before any offset is applied.
                            parser.HasFieldsEnclosedInQuotes = false;
                            buffer = parser.ReadFields();
                        }
                    }

                    #endregion

                    // The catch at the bottom covers everything from here through the last
                    // posting, including index and number errors from short or malformed records.
                    try
                    {
                        // The old account number is the first eight characters after all quote
                        // characters are removed. Removing quotes shifts later characters left, so
                        // every offset below refers to the quote-free text. A record shorter than
                        // eight characters throws ArgumentOutOfRangeException into the catch.
                        buchung.AltKonto = buffer[0].Replace("\"", "").Substring(0, 8).TrimEnd();

                        double d;
                        // Numeric account numbers go through double, which drops leading zeros:
                        // "00001200" becomes 1200 and then "1200", the form the skip check and the
                        // mapping then see. Non-numeric values such as "A100" stay exactly as
                        // read.
                        if (double.TryParse(buchung.AltKonto, out d))
                        {
                            // Numerisch
                            buchung.AltKonto = d.ToString();
                        }

                        #region Konto Übergehen
                        bool bskip = false;
                        double d2;
                        // A numeric account reaches the skip check as a whole-number string
                        // through Int64, so "1200" stays "1200". A decimal value such as "12.5"
                        // makes Convert.ToInt64 throw a FormatException, and the line ends in the
                        // catch.
                        if (double.TryParse(buchung.AltKonto, out d2))
                        {
                            // Numerisch
                            bskip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            // Nicht numerisch
                            bskip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // A skipped account produces neither a posting nor an entry in the hint
                        // list.
                        if (bskip)
                        {
                            // Reading the next line before continue is what moves the loop
                            // forward, because the while condition itself does not read.
                            line = reader.ReadLine();
                            continue;
                        }
                        #endregion

                        // The mapping runs on the same buchung whose AltKonto was set above,
                        // together with the fresh ukonto. Afterwards the code reads Abgelehnt and
                        // UKONTO_KONTO from that object, so this call must come before both.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, ukonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            #region Buchung nicht Importiert
                            // Rejected records go to the static list reached through the type
                            // name, not through the thirdPartyProvidersImport instance passed in.
                            // No postings are created for them.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            #endregion

                            line = reader.ReadLine();
                            continue;
                        }

                        altkonto = buchung.AltKonto;
                        neukonto = buchung.KONTO;
                        ukonto_KONTO = buchung.UKONTO_KONTO;

                        #region Automatikkonto Übergehen
                        // Compares text against the string form of the three automatic accounts
                        // from faktoren. A line mapped onto any of them is dropped before its
                        // amounts are read, so even a broken amount section on such a line raises
                        // no error.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                                || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                                || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        #endregion

                        saldo.EbSoll = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        // Characters 8 to 16 and the single character between two consecutive
                        // amount fields, such as offset 31 here, are never read.
                        saldo.EbHaben = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // The opening balance is debit minus credit, rounded to cents. EbSoll
                        // 1500.00 and EbHaben 250.40 give 1249.60, while EbSoll 100.00 and EbHaben
                        // 300.00 give -200.00. Rounding removes binary leftovers such as
                        // 1249.6000000000001, so the zero test below is exact.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                        // Unlike the opening balance, the period values are kept unrounded; only
                        // period 12 is rounded, after the folding below.
                        saldo.Soll01 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        saldo.Haben01 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(62, 14).TrimEnd());
                        saldo.Soll02 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        saldo.Haben02 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(92, 14).TrimEnd());
                        saldo.Soll03 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        saldo.Haben03 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(122, 14).TrimEnd());
                        saldo.Soll04 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(152, 14).TrimEnd());
                        saldo.Soll05 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(182, 14).TrimEnd());
                        saldo.Soll06 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(212, 14).TrimEnd());
                        saldo.Soll07 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        saldo.Haben07 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(242, 14).TrimEnd());
                        saldo.Soll08 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(272, 14).TrimEnd());
                        saldo.Soll09 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(302, 14).TrimEnd());
                        saldo.Soll10 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(332, 14).TrimEnd());
                        saldo.Soll11 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(362, 14).TrimEnd());
                        saldo.Soll12 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        saldo.Haben12 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(392, 14).TrimEnd());
                        // Periods 13 to 15 are read only to be added into period 12; they never
                        // produce postings of their own.
                        saldo.Soll13 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        saldo.Haben13 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(422, 14).TrimEnd());
                        saldo.Soll14 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(452, 14).TrimEnd());
                        // Soll15 at offset 467 needs the record to reach 481 characters, and
                        // unlike Haben15 it has no fallback. A record that ends before it fails
                        // the whole line.
                        saldo.Soll15 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        // The last field is optional. Any exception here sets Haben15 to 0 instead
                        // of failing the line, for example a record shorter than 496 characters
                        // after whitespace trimming, or an empty field. A record of exactly 482
                        // characters makes Substring(482, 14) throw, so Haben15 becomes 0.
                        try
                        {
                            saldo.Haben15 = Convert.ToDouble(buffer[0].Replace("\"", "").Substring(482, 14).TrimEnd());
                        }
                        catch (Exception)
                        {
                            saldo.Haben15 = 0;
                        }

                        // The closing periods 13 to 15 are added into period 12 and rounded to
                        // cents. Soll12 100.00, Soll13 20.50, Soll14 0 and Soll15 4.25 give
                        // 124.75, posted as one debit in fiscal month 12.
                        saldo.Soll12 = Math.Round((saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15), 2);
                        // Zeroing the folded periods leaves their amounts only in period 12 of the
                        // Saldo, so each is counted once.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Soll15 = 0;

                        // Same fold for the credits. A Haben15 already set to 0 by the fallback
                        // above simply adds nothing.
                        saldo.Haben12 = Math.Round((saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15), 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;
                        saldo.Haben15 = 0;

                        /* Buchungen importieren */
                        if (!string.IsNullOrEmpty(neukonto))
                        {
                            #region Werte in Buchung parken
                            #region EB-Vortrag
                            // The opening balance is posted as one net amount with its sign:
                            // positive when debits exceed credits, negative otherwise. The monthly
                            // values below are instead posted as separate debit and credit
                            // postings. A balance of exactly 0.00 produces no posting.
                            if (saldo.EbSaldo != 0)
                            {
                                // Each posting needs its own object because the list stores
                                // references. Reusing one instance would leave every list entry
                                // showing the values of the last posting.
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                // The opening-balance posting carries key "7", while every monthly
                                // posting below carries "4"; the value is set as a fixed string.
                                buchung.BUCHUNGSSL = "7";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
                                // Opening balances are offset against the automatic G/L account
                                // from faktoren, the same account whose mapped lines are dropped
                                // above. The monthly values use the clearing account instead.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                buchung.BETRAG = saldo.EbSaldo;
                                // The opening balance is dated in fiscal month 1, the same month
                                // as the first monthly postings.
                                buchung.WjMonat = 1;
                                // faktoren.BuchungsMonat turns the fiscal month into a date, which
                                // is stored as a short date string, and month and year are parsed
                                // back from that string. ToShortDateString and DateTime.Parse both
                                // use the current culture, so the round trip relies on both
                                // running under the same culture.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                // Calendar month and year come from the date, not from WjMonat.
                                // They differ from the fiscal month whenever BuchungsMonat places
                                // a fiscal month in another calendar month.
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                // The document date is always the posting date.
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // The document number is the new account plus the fiscal month, so
                                // KONTO "1200" in month 1 gives "1200_1". The opening balance, the
                                // month 1 debit and the month 1 credit of that account all share
                                // this number.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                // Postings are appended in a fixed order per line: the opening
                                // balance first, then each month's debit before its credit.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            #endregion

                            #region Monatswerte gegen das Verrechnungskonto buchen
                            // Debit amounts are posted as read, with a positive sign, against the
                            // clearing account from faktoren.
                            if (saldo.Soll01 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
                                // Every monthly posting of every line uses this same offset
                                // account, so all monthly amounts of the file meet in it.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll01;
                                buchung.WjMonat = 1;
                                // BuchungsMonat(1) is called again for each posting of month 1.
                                // The opening balance and both month 1 postings share one date as
                                // long as it returns the same value each time.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // Credits become separate postings and are not netted with the same
                            // month's debit. Soll01 500.00 and Haben01 200.00 give +500.00 and
                            // -200.00, not one posting of +300.00.
                            if (saldo.Haben01 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Negation puts the credit side into the sign, so Haben01 300.00
                                // gives BETRAG -300.00. A credit field that itself holds a
                                // negative number, such as -50.00, becomes a positive posting of
                                // 50.00.
                                buchung.BETRAG = saldo.Haben01 * -1;
                                buchung.WjMonat = 1;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                // Debit and credit postings of a month carry the same text and
                                // document number, so only the sign of BETRAG tells them apart.
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // Month 2 repeats the month 1 pattern; between these blocks only the
                            // amount field and the month number change. A change to one posting
                            // field usually has to be made in all twenty-four monthly blocks and
                            // in the opening block.
                            if (saldo.Soll02 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll02;
                                // WjMonat 2 gives document numbers such as "1200_2", so each
                                // account gets one document number per fiscal month.
                                buchung.WjMonat = 2;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The debit and credit tests are independent. A zero credit skips only
                            // this posting, and a debit in the same month is still posted.
                            if (saldo.Haben02 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Only an exact zero is skipped, so Haben02 0.01 still produces a
                                // posting of -0.01. A field reading "0.00" parses to exactly 0 and
                                // is skipped.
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
                            // Amounts for months 1 to 11 are posted without rounding, exactly as
                            // parsed from their fields.
                            if (saldo.Soll03 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll03;
                                buchung.WjMonat = 3;
                                // Convert.ToInt32 turns WjMonat into the int argument for
                                // BuchungsMonat, here 3.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // A credit posting exists only when Haben03 is non-zero. An account
                            // with activity on one side only gets a single posting for that month.
                            if (saldo.Haben03 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // If BuchungsMonat or the date parsing throws in this block, the
                            // postings already added for this line stay in the list. That covers
                            // the opening balance through month 3, while the rest of the line is
                            // abandoned.
                            if (saldo.Soll04 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            if (saldo.Haben04 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // Month 5 and the later blocks keep the same shape. The
                            // opening-balance block differs from them only in key, offset account,
                            // amount, month and text.
                            if (saldo.Soll05 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // Haben05 1234.56 adds BETRAG -1234.56, dated by BuchungsMonat(5) and
                            // numbered like "1200_5".
                            if (saldo.Haben05 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // A line whose opening balance and period fields are all zero adds no
                            // postings at all, even though it passed the skip check, the mapping
                            // and the automatic-account check.
                            if (saldo.Soll06 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // One line can add at most 25 postings: one opening balance plus a
                            // debit and a credit for each of the twelve months.
                            if (saldo.Soll07 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            if (saldo.Haben07 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // An unrounded value such as 10.123 in this field is posted as 10.123.
                            // The same value in period 13, with the other closing periods at zero,
                            // would be rounded to 10.12 when folded into month 12.
                            if (saldo.Soll09 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // The test compares against exact zero, and a parsed "-0.00" also
                            // equals zero, so it is skipped.
                            if (saldo.Soll10 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            if (saldo.Haben10 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // Month 11 is the last month posted straight from its own fields;
                            // month 12 uses the folded totals.
                            if (saldo.Soll11 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // Soll12 already holds periods 12 to 15, rounded to cents, so this
                            // single posting stands for all four closing periods. The 124.75 from
                            // the fold example above would be posted here with WjMonat 12 and
                            // document number "1200_12".
                            if (saldo.Soll12 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            // Haben12 likewise holds the credits of periods 12 to 15. Haben12
                            // 80.00 plus Haben13 15.00 gives a posting of -95.00.
                            if (saldo.Haben12 != 0)
                            {
                                buchung = new Buchung();
                                ukonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = Buchungskreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altkonto;
                                buchung.KONTO = neukonto;
                                buchung.UKONTO_KONTO = ukonto_KONTO;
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
                            #endregion
                            #endregion
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult receives the exception and Errorresult. Only a result whose
                        // text is exactly "OK" lets the import go on with the next line.
                        if (buchung.ErrorResult(ex, Errorresult).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            // Any other result stops the whole import at this line. Earlier
                            // postings stay in both lists, and the using block closes the reader.
                            return;
                        }
                    }

                    // Normal advance after a fully processed line. This includes a line whose new
                    // account is empty, which passes the checks above but produces no postings.
                    line = reader.ReadLine();
                }
            }
        }
    }
}
