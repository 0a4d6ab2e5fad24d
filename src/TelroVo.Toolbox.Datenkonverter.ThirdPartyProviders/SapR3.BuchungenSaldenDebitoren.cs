/*
 * Turns a balance list export, given as one text line per row, into opening-balance and monthly
 * movement postings for customer accounts. Each row is split on tabs, or on semicolons as a
 * fallback. Numeric data rows from fiscal year 2000 on become SapSusa records, which are then
 * grouped by account. For each company code and each account group, the rows of that code are
 * mapped to a new account and reduced to an opening balance plus a debit and a credit movement per
 * month, with periods 13 to 15 folded into month 12. Each non-zero value then becomes a Buchung
 * appended to thirdPartyProvidersImport.ListeBuchung, while rejected accounts are collected in the
 * static hint list on ThirdPartyProvidersImport.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP;
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	public partial class SapR3 : IThirdPartyProvider
    {
		#region Debitoren
		/// <summary>
		/// Builds postings for customer accounts from a balance list export. Each row is split into
		/// fields, kept only if it is a data row from the year 2000 on, and grouped by account. For
		/// each company code in listeOriginalBuchungskreise, every group then gives one
		/// opening-balance posting and up to two postings per month (debit and credit) in
		/// thirdPartyProvidersImport.ListeBuchung. Rejected accounts go to
		/// ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.
		/// </summary>
		private void Buchungen_SaldenDebitoren(List<string> listeOriginalSaldenlisteDebitoren, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules, so "1234.56" reads as 1234.56 whatever the
            // machine's regional settings are. A "," is read as a thousands separator, not as a
            // decimal point.
            StringReader fremdsystemReader = null; System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Collects one SapSusa per accepted row. The parsing loop fills it completely before
            // any grouping or posting starts, and nothing adds to it afterwards.
            List<SapSusa> susaDaten = new List<SapSusa>();

            // Each list entry is parsed on its own, so a quoted field cannot span two entries. The
            // index i is used again later by the company code loop, but the two loops run one
            // after the other.
            for (int i = 0; i < listeOriginalSaldenlisteDebitoren.Count; i++)
            {
                // daten gets a value on both the try path and the catch path. It is therefore
                // always set by the time daten.Length is checked.
                string[] daten;

                // The first attempt honours quoted fields. If ReadFields throws on a row (for
                // example on stray quotes), the catch block parses the same row again without
                // quote handling.
                try
                {

                    // A StringReader over the single row feeds TextFieldParser, so the row gets
                    // the parser's quote and delimiter rules without any file being involved.
                    fremdsystemReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    // The using block disposes the parser even when ReadFields throws. The catch
                    // block then starts over with a fresh reader of its own.
                    using (var fremdsystemParser = new TextFieldParser(fremdsystemReader))
                    {
                        // Tab is the only delimiter on this first pass, so commas and semicolons
                        // inside a field are kept as plain text.
                        fremdsystemParser.Delimiters = new string[] { "\t" };
                        fremdsystemParser.TextFieldType = FieldType.Delimited;
                        // With quote handling on, a quoted field that contains a tab stays one
                        // field. An unbalanced quote makes ReadFields throw
                        // MalformedLineException, which sends the row to the catch block.
                        fremdsystemParser.HasFieldsEnclosedInQuotes = true;
                        // ReadFields takes the one line held by the reader. TextFieldParser skips
                        // blank lines, so a blank row yields null instead of an array.
                        daten = fremdsystemParser.ReadFields();
                    }
                    // The reader is released and cleared at once, so at most one StringReader is
                    // open for each row.
                    fremdsystemReader.Dispose(); fremdsystemReader = null;

                    // A row that gives no fields is skipped.
                    if (daten == null)
                    {
                        // Continuing here also skips the semicolon retry and the SapSusa creation
                        // for this row.
                        continue;
                    }

                    // Any quote characters still in a field are removed, so values like "1000"
                    // convert cleanly below.
                    for (int k = 0; k < daten.Length; k++)
                    {
                        // The null-conditional call keeps a null entry as null instead of throwing
                        // on it.
                        daten[k] = daten[k]?.Replace("\"", "");
                    }
                }
                catch (Exception)
                {
                    // Fallback parse with quote handling off. Quotes stay in the fields and are
                    // stripped afterwards. An exception thrown here is not caught and ends the
                    // whole method.
                    fremdsystemReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    // The row is read again from its start with a new reader, because the first
                    // reader has already been read from.
                    using (var fremdsystemParser = new TextFieldParser(fremdsystemReader))
                    {
                        fremdsystemParser.Delimiters = new string[] { "\t" };
                        fremdsystemParser.TextFieldType = FieldType.Delimited;
                        // With quote handling off, quote characters count as ordinary text. A row
                        // that the quoted pass rejected can therefore still be split on its tabs.
                        fremdsystemParser.HasFieldsEnclosedInQuotes = false;
                        daten = fremdsystemParser.ReadFields();
                    }
                    // Released at once, as on the first pass, before the same null check and quote
                    // stripping are applied.
                    fremdsystemReader.Dispose(); fremdsystemReader = null;
                    if (daten == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < daten.Length; k++)
                    {
                        daten[k] = daten[k]?.Replace("\"", "");
                    }
                }

                // A single field means the row had no tab. The row is then split again on ";" to
                // support semicolon-separated exports. The fields from this parse keep no quote
                // stripping beyond what TextFieldParser does itself.
                if (daten.Length == 1)
                {
                    // The one-field tab result is dropped, and daten takes whatever the semicolon
                    // pass returns.
                    daten = null;

                    // A third reader over the same row starts from its beginning again.
                    fremdsystemReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    // This pass runs whether the single field came from the quoted tab pass or the
                    // unquoted one.
                    using (var fremdsystemParser = new TextFieldParser(fremdsystemReader))
                    {
                        // Example: a row with fields 100, 4711, 1000, a fiscal year, 3, 1000.00,
                        // 1500.00 and EUR, separated by semicolons, splits into eight fields,
                        // which is exactly enough for the indexing below.
                        fremdsystemParser.Delimiters = new string[] { ";" };
                        fremdsystemParser.TextFieldType = FieldType.Delimited;
                        // Quote handling is on again. An unbalanced quote makes ReadFields throw
                        // here, and on this pass nothing catches it, so the method ends.
                        fremdsystemParser.HasFieldsEnclosedInQuotes = true;
                        daten = fremdsystemParser.ReadFields();
                    }
                    fremdsystemReader.Dispose(); fremdsystemReader = null;
                }

                // A SapSusa is created for every row, but only rows that pass both checks below
                // are added to susaDaten.
                SapSusa sapSusa = new SapSusa();

                // value only receives the parse result. The number itself is read again from
                // daten[0] further down.
                Int64 value;
                // Only rows whose first field is an integer are used. This skips header and title
                // lines. Such a row must have at least eight fields (0 to 7), or the indexing
                // below throws.
                if (Int64.TryParse(daten[0], out value))
                {
                    // Field 3 is the fiscal year. Rows before 2000 are dropped. A non-numeric year
                    // here throws instead of being skipped.
                    if (Convert.ToInt64(daten[3]) >= 2000)
                    {
                        // Fields by position: 0 Mandant, 1 Konto, 2 Buchungskreis, 3 Wj, 4
                        // Periode, 5 EbSaldo, 6 Saldoperiode, 7 Waehrung. Any field that fails to
                        // convert throws out of the whole method.
                        sapSusa.Mandant = Convert.ToInt64(daten[0]);
                        // Buchungskreis must fit into an Int32. It is later compared with the
                        // company code text after that text goes through the same conversion.
                        sapSusa.Buchungskreis = Convert.ToInt32(daten[2]);
                        sapSusa.Wj = Convert.ToInt64(daten[3]);
                        // Periode decides which monthly bucket the row fills. Values outside 1 to
                        // 15 fill no bucket, but such a row can still supply the opening balance.
                        sapSusa.Periode = Convert.ToInt32(daten[4]);
                        // Reading the account as Int64 already drops leading zeros, so 000123 is
                        // stored as 123.
                        sapSusa.Konto = Convert.ToInt64(daten[1]);
                        // Vorzeichen is left empty because the sign is carried in the amounts
                        // themselves.
                        sapSusa.Vorzeichen = "";
                        // The sign is taken from any "-" in the text, leading or trailing.
                        // "1500.00-" and "-1500.00" both give -1500.00, the credit side (H).
                        // Without a "-" the value is positive, the debit side (S).
                        string vorzeichen = ""; if (daten[5].Contains("-")) { vorzeichen = "H"; } else { vorzeichen = "S"; }
                        sapSusa.EbSaldo = Convert.ToDouble(daten[5].Replace("-", ""), culture); if (vorzeichen == "H") { sapSusa.EbSaldo = (sapSusa.EbSaldo * -1); }
                        // Same sign rule for the period balance in field 6.
                        string vorzeichenPe = ""; if (daten[6].Contains("-")) { vorzeichenPe = "H"; } else { vorzeichenPe = "S"; }
                        // Saldoperiode gets the same sign treatment, so both values are signed
                        // alike before their difference is taken.
                        sapSusa.Saldoperiode = Convert.ToDouble(daten[6].Replace("-", ""), culture); if (vorzeichenPe == "H") { sapSusa.Saldoperiode = (sapSusa.Saldoperiode * -1); }
                        sapSusa.Waehrung = daten[7];

                        // Only rows whose fields all converted reach this point. A conversion
                        // error on any field throws before the add.
                        susaDaten.Add(sapSusa);
                    }
                }
            }

            // Grouping is by account only, across all company codes. The company code filter is
            // applied later, inside each group.
            var debitorChunks =
           from position in susaDaten
           group position by position.Konto into Group
           select Group;

            // Every company code is processed against every account group, so one account can
            // produce postings in several company codes.
            for (int i = 0; i < listeOriginalBuchungskreise.Count; i++)
            {
                // Only the text before the first space counts as the company code, so "1000 Name"
                // gives "1000". It must convert to Int32 below, or Convert.ToInt32 throws.
                string buKreis = listeOriginalBuchungskreise[i].Split(' ').ElementAt(0);

                // debitorChunks is a deferred LINQ query, so the grouping over susaDaten runs
                // again for each company code. The groups come out in the order their account
                // first appears in susaDaten.
                foreach (var item in debitorChunks)
                {
                    // A new balance holder is created per account and company code, so period
                    // values never carry over between accounts.
                    Saldo einzelSaldo = new Saldo();
                    // A fresh Unterkonto is passed to the account lookup for the rows of this
                    // group.
                    Unterkonto unterkonto = new Unterkonto();
                    // One Buchung serves all rows of the group, and its AltKonto and KONTO are
                    // overwritten for each matching row. Only the values of the last matching row
                    // that was neither skipped nor rejected survive in konto_alt, konto_sv_neu and
                    // ukonto_konto.
                    Buchung buchung = new Buchung();

                    Int32 nummerIstBuKr = 0;
                    string konto_alt = string.Empty;
                    // konto_sv_neu starts empty for every group. If it is still empty after the
                    // row loop, the group makes no postings for this company code.
                    string konto_sv_neu = string.Empty;
                    string ukonto_konto = string.Empty;

                    // The group is copied into a list so that its rows can be walked by index.
                    List<SapSusa> werte = new List<SapSusa>();
                    // Enumerating the group yields its SapSusa records in the order they have in
                    // susaDaten.
                    foreach (SapSusa value in item)
                    {
                        werte.Add(value);
                    }
                    // Rows are walked in input order, so the order of the export decides which row
                    // sets the opening balance first.
                    for (int k = 0; k < werte.Count; k++)
                    {
                        // BuKr is set only by rows of this company code. After the loop it holds
                        // that code if the group has such a row, and the check before posting
                        // compares against that value.
                        if (werte[k].Buchungskreis == Convert.ToInt32(buKreis))
                        {
                            einzelSaldo.BuKr = werte[k].Buchungskreis;
                            // AltKonto is rebuilt from the Int64 account number for each matching
                            // row, so no text from an earlier row is carried over.
                            buchung.AltKonto = werte[k].Konto.ToString();
                            //Führende 0 entfernen falls Konvertierung kein Problem
                            double dg1;
                            // A round trip through double drops leading zeros from the account
                            // number, so "000123" gives "123".
                            if (double.TryParse(buchung.AltKonto, out dg1))
                            {
                                buchung.AltKonto = dg1.ToString();
                            }

                            // For each matching row, one of the two checks below sets this flag.
                            bool istSkippenKonto = false;
                            double iskonto;
                            // Numeric accounts are normalised through Int64 before the skip check,
                            // so the check always sees the same form of the number.
                            if (double.TryParse(buchung.AltKonto, out iskonto))
                            {
                                // The skip list is queried with the account as plain digits, for
                                // example 4711 for an export value of 0004711.
                                istSkippenKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                // A non-numeric AltKonto is checked in its text form, with no
                                // normalisation.
                                istSkippenKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            // Accounts on the skip list produce no period values and no postings.
                            if (!istSkippenKonto)
                            {
                                // The lookup sets the new account number and can mark the booking
                                // as rejected (Abgelehnt).
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                // Rejected bookings are only collected for review. konto_sv_neu
                                // stays empty, so no postings are made for this account.
                                if (buchung.Abgelehnt == true)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                }
                                else
                                {
                                    // These values are kept after the row loop, because the
                                    // postings are built afterwards from new Buchung objects.
                                    konto_alt = buchung.AltKonto; konto_sv_neu = buchung.KONTO; ukonto_konto = buchung.UKONTO_KONTO;

                                    // If the lookup resolves to one of the collective accounts
                                    // (customer, supplier or general ledger), no period values are
                                    // stored. The balances then stay zero, and nothing is posted
                                    // even though konto_sv_neu is set.
                                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString())
                                    {

                                    }
                                    else if (buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())
                                    {

                                    }
                                    else
                                    {
                                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                        {

                                        }
                                        else
                                        {
                                            // Only individual customer accounts get the customer
                                            // prefix. This changes buchung.KONTO but not
                                            // konto_sv_neu, which was captured before.
                                            buchung.KONTO = faktoren.Praefix_Debitor + buchung.KONTO;

                                            // Every row carries the opening balance, so it is
                                            // taken from any row while EbSaldo is still zero,
                                            // also for a group without a period 1 row; the
                                            // period 1 row sets it again.
                                            if (einzelSaldo.EbSaldo == 0) einzelSaldo.EbSaldo = werte[k].EbSaldo;
                                            if (werte[k].Periode == 1)
                                            {
                                                // Overwriting EbSaldo here makes the period 1 row
                                                // decide the opening balance that is posted later,
                                                // even if an earlier row has already set it.
                                                einzelSaldo.EbSaldo = werte[k].EbSaldo;
                                                // The movement is the period balance minus the
                                                // opening balance, rounded to cents. Example:
                                                // opening 1000.00 and period 1500.00 give a debit of
                                                // 500.00. Opening 1000.00 and period 800.00 give
                                                // -200.00, stored as a credit of 200.00.
                                                double saldo = Math.Round((werte[k].Saldoperiode - einzelSaldo.EbSaldo), 2);
                                                // Credit amounts are stored as positive values. The
                                                // sign is restored when the posting is built.
                                                if (saldo < 0) { einzelSaldo.Haben01 = (saldo * -1); }
                                                else { einzelSaldo.Soll01 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 2)
                                            {
                                                // For later periods the opening balance comes from
                                                // that period's own row, not from
                                                // einzelSaldo.EbSaldo.
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Example: a period 2 row with EbSaldo 1000.00 and
                                                // Saldoperiode 1350.25 gives 350.25, which is stored
                                                // in Soll02.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben02 = (saldo * -1); }
                                                else { einzelSaldo.Soll02 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 3)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Example: EbSaldo 1000.00 and Saldoperiode 600.40
                                                // give -399.60, so Haben03 holds 399.60.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben03 = (saldo * -1); }
                                                else { einzelSaldo.Soll03 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 4)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Rounding to two decimals removes floating-point
                                                // noise. Without it, 1000.10 minus 1000.00 gives a
                                                // value slightly above 0.10.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben04 = (saldo * -1); }
                                                else { einzelSaldo.Soll04 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 5)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // A second row for the same period assigns its
                                                // bucket again instead of adding to it.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben05 = (saldo * -1); }
                                                else { einzelSaldo.Soll05 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 6)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // A zero difference is stored in Soll06 as 0, and
                                                // the posting step treats that as nothing to post.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben06 = (saldo * -1); }
                                                else { einzelSaldo.Soll06 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 7)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Example: EbSaldo -500.00 and Saldoperiode -200.00
                                                // give 300.00, a debit movement in Soll07.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben07 = (saldo * -1); }
                                                else { einzelSaldo.Soll07 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 8)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Example: EbSaldo -500.00 and Saldoperiode -900.00
                                                // give -400.00, stored as 400.00 in Haben08.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben08 = (saldo * -1); }
                                                else { einzelSaldo.Soll08 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 9)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben09 = (saldo * -1); }
                                                else { einzelSaldo.Soll09 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 10)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Example: EbSaldo 2000.00 and Saldoperiode 2000.00
                                                // give 0.00, so month 10 posts nothing.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben10 = (saldo * -1); }
                                                else { einzelSaldo.Soll10 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 11)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben11 = (saldo * -1); }
                                                else { einzelSaldo.Soll11 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 12)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Period 12 is written here first. The amounts of
                                                // periods 13 to 15 are added to it only after all
                                                // rows of the group are read.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben12 = (saldo * -1); }
                                                else { einzelSaldo.Soll12 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 13)
                                            {
                                                // Periods 13 to 15 are collected separately here and
                                                // folded into period 12 after the loop.
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Example: EbSaldo 0.00 and Saldoperiode 25.50 give
                                                // Soll13 25.50, which is later added to Soll12.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben13 = (saldo * -1); }
                                                else { einzelSaldo.Soll13 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 14)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben14 = (saldo * -1); }
                                                else { einzelSaldo.Soll14 = (saldo); }
                                            }
                                            else if (werte[k].Periode == 15)
                                            {
                                                double ebSaldo_temp = werte[k].EbSaldo;
                                                // Period 15 is the highest period read. Rows with a
                                                // higher Periode fill no bucket.
                                                double saldo = Math.Round((werte[k].Saldoperiode - ebSaldo_temp), 2);
                                                if (saldo < 0) { einzelSaldo.Haben15 = (saldo * -1); }
                                                else { einzelSaldo.Soll15 = (saldo); }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Periods 13 to 15 have no posting month of their own, so they are added into
                    // month 12 and then cleared. Example: Soll12 100.00 plus Soll13 25.50 gives
                    // Soll12 125.50.
                    einzelSaldo.Soll12 = Math.Round((einzelSaldo.Soll12 + einzelSaldo.Soll13 + einzelSaldo.Soll14 + einzelSaldo.Soll15), 2);
                    // Clearing periods 13 to 15 after the fold leaves each amount in a single
                    // bucket of einzelSaldo.
                    einzelSaldo.Soll13 = 0; einzelSaldo.Soll14 = 0; einzelSaldo.Soll15 = 0;

                    // Example: Haben12 40.00, Haben13 0.00, Haben14 10.00 and Haben15 0.00 give
                    // Haben12 50.00. Debit and credit are folded separately, so month 12 can post
                    // both a debit and a credit.
                    einzelSaldo.Haben12 = Math.Round((einzelSaldo.Haben12 + einzelSaldo.Haben13 + einzelSaldo.Haben14 + einzelSaldo.Haben15), 2);
                    einzelSaldo.Haben13 = 0; einzelSaldo.Haben14 = 0; einzelSaldo.Haben15 = 0;

                    // Postings are made only if the group has a row of this company code
                    // and an account number was found for it.
                    if (einzelSaldo.BuKr == Convert.ToInt32(buKreis) && !String.IsNullOrEmpty(konto_sv_neu))
                    {
                        // The opening balance is posted in month 1 with key "7", against the
                        // customer collective account. Its sign is kept: credit balances post as
                        // negative amounts.
                        if (einzelSaldo.EbSaldo != 0)
                        {
                            // A new Buchung is built for each posting, separate from the one used
                            // for the account lookup during the row loop.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            // MANDANT comes from the configured new client number, not from the
                            // Mandant column of the export.
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            // nummerIstBuKr is never changed from 0 in this method.
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "7";
                            // AltKonto keeps the old account number without prefix, while KONTO
                            // gets the resolved new number.
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            // UKONTO_KONTO is whatever the account lookup set for the last
                            // accepted row of the group.
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            // Example: a debit balance of 1000.00 posts 1000.00, and a credit
                            // balance of 1000.00 posts -1000.00.
                            buchung.BETRAG = einzelSaldo.EbSaldo;
                            // The opening balance is dated in fiscal month 1, whichever period its
                            // row came from.
                            buchung.WjMonat = 1;
                            // The posting date comes from faktoren.BuchungsMonat for the fiscal
                            // month. Calendar month and year are read back from the short date
                            // string, so that string must parse under the current culture.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // BELEGDATUM is set to the posting date, so document date and posting
                            // date are the same on these generated postings.
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // The document number is the account plus "_" plus the fiscal month.
                            // All postings of one account in one month share it, debit and credit
                            // alike.
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            // The fixed text tells the opening balance apart from the monthly
                            // postings, which carry "Monatsvortrag aus Saldenliste".
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            // ListeBuchung receives postings group by group: opening balance
                            // first, then months 1 to 12, with the debit before the credit in each
                            // month.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Monthly movements use key "4" against the clearing account. Debits post
                        // as positive amounts and credits as negative amounts. Months with a zero
                        // movement are not posted.
                        if (einzelSaldo.Soll01 != 0)
                        {
                            // Soll01 holds a positive debit movement and is posted unchanged.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            // The counter account is the configured clearing account, not the
                            // customer collective account used for the opening balance.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Soll01 500.00 posts BETRAG 500.00.
                            buchung.BETRAG = einzelSaldo.Soll01;
                            buchung.WjMonat = 1;
                            // BuchungsMonat is called again for each posting, so every posting of
                            // a month gets the date it returns for that fiscal month.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // A single period 1 row sets only one of Soll01 and Haben01, so it leads
                        // to at most one of the two month 1 movement postings.
                        if (einzelSaldo.Haben01 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A credit movement is stored as a positive value, so it is negated
                            // here to post as a negative amount.
                            buchung.BETRAG = (einzelSaldo.Haben01 * -1);
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Month 2 follows the same pattern as month 1. Only the bucket and the
                        // month number change.
                        if (einzelSaldo.Soll02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = einzelSaldo.Soll02;
                            // WjMonat 2 drives both the posting date and the BELEGNR suffix, for
                            // example 10001_2 for konto_sv_neu 10001.
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Haben02 200.00 posts BETRAG -200.00.
                            buchung.BETRAG = (einzelSaldo.Haben02 * -1);
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Like every movement check, this compares exactly with 0. The rounding to
                        // cents done earlier turns tiny leftovers from the subtraction into 0.
                        if (einzelSaldo.Soll03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = einzelSaldo.Soll03;
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = (einzelSaldo.Haben03 * -1);
                            // The month 3 credit shares its BELEGNR with the month 3 debit, for
                            // example 10001_3.
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Soll04 350.25 from the period 4 row posts 350.25 in fiscal
                            // month 4.
                            buchung.BETRAG = einzelSaldo.Soll04;
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Haben04 399.60 posts -399.60.
                            buchung.BETRAG = (einzelSaldo.Haben04 * -1);
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Each month's two checks are independent of each other, so a month
                        // without movement adds nothing to ListeBuchung.
                        if (einzelSaldo.Soll05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = einzelSaldo.Soll05;
                            // KaldenderJahrMonat is read back from the date that BuchungsMonat
                            // gives for WjMonat 5, not copied from WjMonat.
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The credit amount is negated here, because Haben05 holds it as a
                            // positive value.
                            buchung.BETRAG = (einzelSaldo.Haben05 * -1);
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Soll06 is posted only when the period 6 difference was zero or above
                            // and not rounded to zero.
                            buchung.BETRAG = einzelSaldo.Soll06;
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: a period 6 row with EbSaldo 800.00 and Saldoperiode 650.00
                            // gives Haben06 150.00, which posts -150.00.
                            buchung.BETRAG = (einzelSaldo.Haben06 * -1);
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Soll07 300.00, from EbSaldo -500.00 and Saldoperiode
                            // -200.00, posts 300.00.
                            buchung.BETRAG = einzelSaldo.Soll07;
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // An account with a credit balance can still post a debit movement,
                            // and the other way round. The sign depends only on the period
                            // difference.
                            buchung.BETRAG = (einzelSaldo.Haben07 * -1);
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Month 8 uses fiscal month 8 for its date, its calendar fields and
                            // the BELEGNR suffix.
                            buchung.BETRAG = einzelSaldo.Soll08;
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Haben08 400.00 posts -400.00.
                            buchung.BETRAG = (einzelSaldo.Haben08 * -1);
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Soll09 is taken as stored, already rounded to cents.
                            buchung.BETRAG = einzelSaldo.Soll09;
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The month 9 credit posts against the same clearing account as the
                            // debit, with the negated amount.
                            buchung.BETRAG = (einzelSaldo.Haben09 * -1);
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Soll10 75.25 posts 75.25 in fiscal month 10, with BELEGNR
                            // ending in _10.
                            buchung.BETRAG = einzelSaldo.Soll10;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Month 10 credits also get the suffix _10, so the BELEGNR of
                            // two-digit months has one more character.
                            buchung.BETRAG = (einzelSaldo.Haben10 * -1);
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Soll11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Month 11 is the last month posted with its own period values only.
                            // Month 12 also carries the folded periods.
                            buchung.BETRAG = einzelSaldo.Soll11;
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Haben11 12.34 posts -12.34.
                            buchung.BETRAG = (einzelSaldo.Haben11 * -1);
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Month 12 already includes the amounts from periods 13 to 15.
                        if (einzelSaldo.Soll12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: after the fold, Soll12 125.50 posts one amount of 125.50 in
                            // month 12, not separate postings for periods 12 and 13.
                            buchung.BETRAG = einzelSaldo.Soll12;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (einzelSaldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = nummerIstBuKr;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto_alt;
                            buchung.KONTO = konto_sv_neu;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: after the fold, Haben12 50.00 posts -50.00.
                            buchung.BETRAG = (einzelSaldo.Haben12 * -1);
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // This is the last posting for the account and company code. The next
                            // group starts with a new Saldo, so no values carry over.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                }
            }
        }
    #endregion Debitoren
    }
}
