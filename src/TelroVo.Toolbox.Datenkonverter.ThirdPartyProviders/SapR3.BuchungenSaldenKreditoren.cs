/*
 * Turns the lines of a supplier balance list into postings for the import. A first pass parses
 * each line as tab-separated with quotes, then without quotes, then with ';'. It keeps rows from
 * fiscal year 2000 on as SapSusa entries that hold signed opening and period balances. A second
 * pass walks every company-code line and, inside it, every account group: it maps the old account
 * through kontenrahmen_Alt and faktoren, and gathers each period's movement into one Saldo as
 * positive debit or credit values, with periods 13 to 15 added into month 12. From that Saldo it
 * appends at most one opening-balance posting and two postings per month to
 * thirdPartyProvidersImport.ListeBuchung, and rejected mappings go into the
 * ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen list instead.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Globalization;
using Microsoft.VisualBasic.FileIO;

using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {

        /// <summary>
        /// Saldenliste / Kreditoren
        /// </summary>
        private void Buchungen_SaldenKreditoren(List<string> listeOriginalSaldenlisteKreditoren, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // The reader is kept outside the loop so each parse attempt below can open a fresh one
            // over the same line and release it right after reading.
            StringReader stringReader = null;
            // en-US is used so that '.' is always the decimal separator, whatever the machine
            // culture. Example: "1234.50" becomes 1234.5, and "1,234.50" also becomes 1234.5
            // because ',' is read as a group separator.
            CultureInfo CultureInfo_uu = CultureInfo.CreateSpecificCulture("en-US"); //6.12.2016 11:40:15
            // Holds every parsed row that passed the numeric and year checks. The second pass
            // reads only this list and never returns to the raw lines, so anything dropped here
            // cannot produce a posting later.
            List<SapSusa> listSapSusa = new List<SapSusa>();
            // Shared by all parse attempts of a line. Each attempt overwrites it, and the ';'
            // attempt clears it first, so the checks after the try/catch always see the result of
            // the last attempt made for the current line.
            string[] readFields = null;
            // Each entry is one line of the balance list. It is parsed on its own, so a bad line
            // affects only that line's parse attempts.
            for (int i = 0; i < listeOriginalSaldenlisteKreditoren.Count; i++)
            {
                // The first attempt reads the line as tab-separated with quoted fields.
                // TextFieldParser throws a MalformedLineException when the quoting is broken, and
                // the catch block then reads the same line again with quote handling switched off.
                try
                {
                    // ReadFields is called once per attempt, so each list entry yields at most one
                    // record even if its string held more than one line.
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    TextFieldParser textFieldParser = new TextFieldParser(stringReader);

                    // Only the tab counts as a separator here. A line that uses ';' comes back as
                    // one single field and is handled by the length check after the try/catch.
                    textFieldParser.Delimiters = (new string[] { "\t" });
                    // Delimited mode is what makes the Delimiters setting take effect; in
                    // fixed-width mode the parser would cut fields by width instead.
                    textFieldParser.TextFieldType = FieldType.Delimited;
                    // With quote handling on, a field that starts with a quote must close it
                    // before the next tab, otherwise ReadFields throws and the catch block reads
                    // the line again.
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    // Parser and reader are disposed right after the single read, and the reader
                    // variable goes back to null until the next attempt creates its own.
                    readFields = textFieldParser.ReadFields(); textFieldParser.Dispose(); stringReader.Dispose(); stringReader = null;
                    // ReadFields returns null when there is nothing to read, for example on an
                    // empty line, so such lines produce no row.
                    if (readFields == null) { continue; }
                    // Quotes that survive parsing, such as those inside a field, are removed so
                    // that the numeric conversions below see plain digits.
                    if (readFields != null) { for (int j = 0; j < readFields.Length; j++) { readFields[j] = readFields[j]?.Replace("\"", ""); } }
                }
                catch (Exception exc)
                {
                    // This retry reads the line tab-separated without quote handling. Quote
                    // characters then stay in the fields until the loop below strips them.
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    // Any exception from the first attempt leads here, not only a malformed line,
                    // because the catch takes Exception.
                    TextFieldParser textFieldParser = new TextFieldParser(stringReader);
                    textFieldParser.Delimiters = (new string[] { "\t" });
                    textFieldParser.TextFieldType = FieldType.Delimited;
                    // With quotes off, a quote character is ordinary text, so a line that failed
                    // above now splits purely on tabs. An exception thrown in this retry is not
                    // caught and propagates to the caller.
                    textFieldParser.HasFieldsEnclosedInQuotes = false;
                    readFields = textFieldParser.ReadFields(); textFieldParser.Dispose(); stringReader.Dispose(); stringReader = null;
                    // An empty line yields null in this retry as well and is skipped before the
                    // length check reads readFields.
                    if (readFields == null) { continue; }
                    // Quote characters that the quote-free read kept are removed here. Example: a
                    // field read as "1000" including its quote marks becomes 1000.
                    if (readFields != null) { for (int j = 0; j < readFields.Length; j++) { readFields[j] = readFields[j]?.Replace("\"", ""); } }
                }

                // A single field means the line held no tab. The line is then read again with ';'
                // as the separator and quoted fields allowed. This path does not strip leftover
                // quote characters.
                if (readFields.Length == 1)
                {
                    // The single field from the tab attempt is dropped; from here on only the
                    // result of the ';' attempt is used for this line.
                    readFields = null;
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    TextFieldParser textFieldParser = new TextFieldParser(stringReader);
                    // Example: a line whose ';'-separated fields are 100, 4711, 1000, a fiscal
                    // year, 1, -50.00, -80.00 and EUR gives eight fields, with -50.00 as opening
                    // balance and -80.00 as period balance.
                    textFieldParser.Delimiters = (new string[] { ";" });
                    textFieldParser.TextFieldType = FieldType.Delimited;
                    // Quoted fields are allowed here too, but unlike the tab attempts this path
                    // has no second try without quote handling.
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    readFields = textFieldParser.ReadFields(); textFieldParser.Dispose(); stringReader.Dispose(); stringReader = null;
                }

                // Expected field layout: 0 Mandant, 1 account, 2 company code, 3 fiscal year, 4
                // period, 5 opening balance, 6 period balance, 7 currency. A data line with fewer
                // than eight fields throws an IndexOutOfRangeException below.
                SapSusa sapSusa = new SapSusa();
                // A non-numeric first field, such as a header line, skips the row before field 3
                // is converted. Once field 0 is numeric, a non-numeric year throws a
                // FormatException instead of skipping the row. Only fiscal years 2000 and later
                // are kept.
                if (Int64.TryParse(readFields[0], out long iSaldoEbString) && Convert.ToInt64(readFields[3]) >= 2000)
                {
                    // These conversions sit outside the try block, so an empty or non-numeric
                    // company code, period or account throws a FormatException that ends the whole
                    // method instead of skipping the line.
                    sapSusa.Mandant = Convert.ToInt64(readFields[0]);
                    sapSusa.Buchungskreis = Convert.ToInt32(readFields[2]);
                    // The fiscal year is kept on the row, but neither the grouping nor the posting
                    // stage below uses it to separate rows; only the threshold of 2000 above
                    // filters by year.
                    sapSusa.Wj = Convert.ToInt64(readFields[3]);
                    // Periods 1 to 15 are handled further down, with 13 to 15 ending up in month
                    // 12.
                    sapSusa.Periode = Convert.ToInt32(readFields[4]);
                    // Parsing the account as a number drops leading zeros: "0000470011" becomes
                    // 470011, and that is the form the skip check and the mapping receive later.
                    sapSusa.Konto = Convert.ToInt64(readFields[1]);
                    // Vorzeichen is always set to an empty string; the balances below carry their
                    // sign in the number itself.
                    sapSusa.Vorzeichen = "";
                    string iSollHabenEb = "";
                    // A '-' anywhere in the amount marks a credit (H), so both "-1234.50" and
                    // "1234.50-" are accepted.
                    if (readFields[5].Contains("-"))
                    {
                        iSollHabenEb = "H";
                    }
                    else
                    {
                        // A field without '-' counts as debit (S), so "0.00" and "250.00" both
                        // take this branch.
                        iSollHabenEb = "S";
                    }

                    // The sign is stripped before parsing and applied again below. Example:
                    // "1234.50-" is parsed as 1234.5 and then stored as -1234.5.
                    sapSusa.EbSaldo = Convert.ToDouble(readFields[5].Replace("-", ""), CultureInfo_uu);

                    // A zero balance written with a '-' becomes -0.0 here, which still compares
                    // equal to 0 in the zero checks further down, so it produces no posting.
                    if (iSollHabenEb == "H")
                    {
                        sapSusa.EbSaldo = sapSusa.EbSaldo * -1;
                    }

                    string iSollHabenFibu = "";
                    // The period balance uses the same sign rule as the opening balance. It is a
                    // cumulative balance, and the monthly movement is derived from it further
                    // down.
                    if (readFields[6].Contains("-"))
                    {
                        iSollHabenFibu = "H";
                    }
                    else
                    {
                        iSollHabenFibu = "S";
                    }

                    sapSusa.Saldoperiode = Convert.ToDouble(readFields[6].Replace("-", ""), CultureInfo_uu);

                    // The period balance must follow the same sign rule as the opening balance
                    // because the movement is their difference. Example: opening -1000.00 and
                    // period balance -1000.00 give a movement of 0 and no posting.
                    if (iSollHabenFibu == "H")
                    {
                        sapSusa.Saldoperiode = sapSusa.Saldoperiode * -1;
                    }

                    // The currency is taken as text without a check, and rows are not separated by
                    // currency when they are grouped below.
                    sapSusa.Waehrung = readFields[7];
                    // Rows are kept in file order, and that order carries into each account group
                    // below, which matters because later rows overwrite period fields set by
                    // earlier ones.
                    listSapSusa.Add(sapSusa);
                }
            }

            // Rows are grouped by old account across all company codes. Each company code is
            // picked out by the comparison inside the loop below.
            var queryGroupUnterkonto = listSapSusa.GroupBy(position => position.Konto).Select(Group => Group);

            // Company codes drive the outer loop, so an account that appears in several company
            // codes gets a separate Saldo and separate postings for each code.
            for (int unbuKrs = 0; unbuKrs < listeOriginalBuchungskreise.Count; unbuKrs++)
            {
                // Only the first space-separated token of a company-code line is used.
                // Convert.ToInt32 further down throws if that token is not numeric.
                string[] unbuKrs_01 = listeOriginalBuchungskreise[unbuKrs].Split(' ');
                // Example: a line "1000 Main" gives "1000". A line that starts with a space gives
                // an empty first token.
                string unbuKrs_02 = unbuKrs_01.ElementAt(0);

                // The grouping query is deferred, so it runs again for every company code; each
                // run sees the same finished listSapSusa.
                foreach (var item2 in queryGroupUnterkonto)
                {
                    // A new Saldo is created for each account within each company code. Its period
                    // fields hold the values from the matching rows of that account.
                    Saldo saldo = new Saldo();
                    // This ukto goes into the mapping call below; each posting later replaces it
                    // with a fresh Unterkonto.
                    Unterkonto ukto = new Unterkonto();

                    // This one Buchung is reused for every row of the account while the rows are
                    // collected. New Buchung objects are created only when postings are written,
                    // so this collecting object never ends up in ListeBuchung.
                    Buchung buchung = new Buchung();
                    int iBuKrDataView_Adapter = 0;
                    // These three strings stay empty unless some row of the current company code
                    // passes the skip check and is not rejected. An empty iUKTONeu then blocks all
                    // postings for the account.
                    string iUKTOAlt = string.Empty;
                    string iUKTONeu = string.Empty;
                    string iUKTOAlt_Uktonr = string.Empty;
                    List<SapSusa> listSapSusaHelp = new List<SapSusa>();
                    // The group is copied into a list so its rows can be walked by index.
                    foreach (var item3 in item2)
                    {
                        listSapSusaHelp.Add(item3);
                    }

                    // Rows are walked in file order. If one account has several rows for the same
                    // period in this company code, for example from two fiscal years, each period
                    // field keeps the value of the last such row.
                    for (int n = 0; n < listSapSusaHelp.Count; n++)
                    {
                        // BuKr is set only from rows of the current company code. After the loop
                        // it holds that code when the account has such a row, and that value
                        // decides whether postings are written below.
                        if (listSapSusaHelp[n].Buchungskreis == Convert.ToInt32(unbuKrs_02))
                        {
                            saldo.BuKr = listSapSusaHelp[n].Buchungskreis;
                            // The account number comes from a long, so this string is a plain
                            // integer without leading zeros.
                            buchung.AltKonto = listSapSusaHelp[n].Konto.ToString();

                            // Parsing the digits as a double and printing them back leaves a plain
                            // integer string unchanged, for example "470011" stays "470011".
                            if (double.TryParse(buchung.AltKonto, out double result_01))
                            {
                                buchung.AltKonto = result_01.ToString();
                            }

                            bool iSkipKonto = false;

                            // The numeric branch passes SkipKonto_Check the account as Int64
                            // digits. The text branch runs only for an account string that does
                            // not parse as a number.
                            if (double.TryParse(buchung.AltKonto, out double result_02))
                            {
                                iSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                iSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            // A skipped account leaves this row out entirely: there is no mapping,
                            // no entry in the hint list and no change to the Saldo.
                            if (iSkipKonto == false)
                            {
                                // The account is mapped to the new chart of accounts. The mapping
                                // can mark the posting as rejected.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, ukto).ToString();

                                // A rejected posting is collected in the shared hint list and its
                                // row is left out. The other rows of the account are still
                                // processed.
                                if (buchung.Abgelehnt == true)
                                {
                                    // The list is reached through the type name, not through the
                                    // thirdPartyProvidersImport parameter, so it is shared beyond
                                    // this call. An entry it already holds is not added a second
                                    // time, and the same collecting Buchung serves every row of
                                    // this account.
                                    if (!ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Contains(buchung))
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    }
                                    // continue moves on to the next row, so this row adds nothing
                                    // to the Saldo and leaves the three values used by the
                                    // postings as they were.
                                    continue;
                                }

                                // These three values are what every posting below uses. They are
                                // taken before Praefix_Kreditor is added further down, so the
                                // postings carry the account number without the prefix.
                                iUKTOAlt = buchung.AltKonto;

                                // Each accepted row overwrites these values, so the postings carry
                                // the mapping of the last accepted row of the account in this
                                // company code.
                                iUKTONeu = buchung.KONTO;

                                iUKTOAlt_Uktonr = buchung.UKONTO_KONTO;

                                // Accounts that map onto one of the opening-balance clearing
                                // accounts get no postings from this list.
                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString())
                                {
                                    // These exits come after the three values above are set. The
                                    // account then counts as mapped, but the row adds nothing to
                                    // the Saldo, and an all-zero Saldo writes no posting.
                                    continue;
                                }

                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())
                                {
                                    continue;
                                }

                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }

                                // The prefix is joined as text: a prefix "7" and account "70001"
                                // give "770001". Only the collecting Buchung gets it, and the next
                                // row's mapping overwrites KONTO again.
                                buchung.KONTO = faktoren.Praefix_Kreditor + buchung.KONTO;

                                //******* EB

                                if (saldo.EbSaldo == 0) saldo.EbSaldo = listSapSusaHelp[n].EbSaldo;
                                // Example: an account with rows for periods 2 and 3 only takes
                                // EbSaldo from the period 2 row through the line above and writes
                                // no month-1 movement.
                                if (listSapSusaHelp[n].Periode == 1)
                                {
                                    // Every row carries the account's opening balance, so the
                                    // line above takes it from any row while EbSaldo is still
                                    // zero, also for an account without a period 1 row; the
                                    // period 1 row sets it again.
                                    saldo.EbSaldo = listSapSusaHelp[n].EbSaldo;

                                    // The monthly amount is the period balance minus the opening
                                    // balance from the same row, rounded to cents to remove
                                    // floating-point noise. Example: opening -1000.00 and period
                                    // balance -1500.00 give -500.00, which is stored as Haben01 =
                                    // 500.00.
                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - saldo.EbSaldo), 2);

                                    // Debit and credit amounts are both kept as positive values.
                                    // The sign is restored only when the posting is written.
                                    if (tmp < 0) { saldo.Haben01 = tmp * -1; }
                                    else { saldo.Soll01 = tmp; }
                                }
                                //*******

                                if (listSapSusaHelp[n].Periode == 2)
                                {
                                    // Periods 2 to 15 follow the same rule as period 1, each row
                                    // against its own opening-balance field, but these branches
                                    // leave saldo.EbSaldo untouched.
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    // Example: an opening field of 200.00 and a period balance of
                                    // 350.00 give tmp 150.00 and Soll02 = 150.00. A difference of
                                    // exactly 0 is stored in Soll02 as 0 and later writes nothing.
                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    // A row sets exactly one of Soll02 and Haben02. The other
                                    // keeps its value, which is zero unless another row of the
                                    // same period set it earlier.
                                    if (tmp < 0) { saldo.Haben02 = tmp * -1; }
                                    else { saldo.Soll02 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 3)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    // Math.Round rounds a value exactly halfway to the even digit,
                                    // so a difference of 0.125 becomes 0.12, not 0.13.
                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben03 = tmp * -1; }
                                    else { saldo.Soll03 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 4)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben04 = tmp * -1; }
                                    else { saldo.Soll04 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 5)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    // The opening field of the period 5 row is used here even when
                                    // saldo.EbSaldo holds a different value taken from another
                                    // row.
                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben05 = tmp * -1; }
                                    else { saldo.Soll05 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 6)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben06 = tmp * -1; }
                                    else { saldo.Soll06 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 7)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben07 = tmp * -1; }
                                    else { saldo.Soll07 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 8)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben08 = tmp * -1; }
                                    else { saldo.Soll08 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 9)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben09 = tmp * -1; }
                                    else { saldo.Soll09 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 10)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben10 = tmp * -1; }
                                    else { saldo.Soll10 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 11)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben11 = tmp * -1; }
                                    else { saldo.Soll11 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 12)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben12 = tmp * -1; }
                                    else { saldo.Soll12 = tmp; }
                                }
                                // Periods 13 to 15 are collected separately so they can be added
                                // into month 12 after the loop.
                                if (listSapSusaHelp[n].Periode == 13)
                                {
                                    // The row's own opening field is used as for periods 2 to 12.
                                    // The result stays in Soll13 or Haben13 only until the folding
                                    // step after the loop.
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben13 = tmp * -1; }
                                    else { saldo.Soll13 = tmp; }
                                }
                                if (listSapSusaHelp[n].Periode == 14)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben14 = tmp * -1; }
                                    else { saldo.Soll14 = tmp; }
                                }
                                // A row with a period outside 1 to 15 matches none of these
                                // branches and leaves the Saldo unchanged.
                                if (listSapSusaHelp[n].Periode == 15)
                                {
                                    double iEb = listSapSusaHelp[n].EbSaldo;

                                    double tmp = Math.Round((listSapSusaHelp[n].Saldoperiode - iEb), 2);

                                    if (tmp < 0) { saldo.Haben15 = tmp * -1; }
                                    else { saldo.Soll15 = tmp; }
                                }
                            }
                        }
                    }
                    //********* 13.,14.,15. monat auf 12.monat schieben
                    saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                    // After the sum, the period 13 to 15 fields are zeroed so that this Saldo
                    // holds only months 1 to 12. Example: Soll12 80.00, Soll13 20.00 and Soll15
                    // 5.00 give Soll12 105.00.
                    saldo.Soll13 = 0;
                    saldo.Soll14 = 0;
                    saldo.Soll15 = 0;

                    // Debit and credit are summed separately, so a period 13 debit of 30.00 and a
                    // month 12 credit of 10.00 still produce two month-12 postings, +30.00 and
                    // -10.00.
                    saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                    saldo.Haben13 = 0;
                    saldo.Haben14 = 0;
                    saldo.Haben15 = 0;
                    //*********

                    if (saldo.BuKr == Convert.ToInt32(unbuKrs_02) && !string.IsNullOrEmpty(iUKTONeu))
                    {
                        // The opening balance becomes one posting with key "7" against the
                        // supplier opening-balance clearing account, in month 1. Its sign is kept
                        // as read: credit balances are negative.
                        if (saldo.EbSaldo != 0)
                        {
                            // A fresh Buchung is created for the opening balance; the Buchung used
                            // while collecting rows is not written to ListeBuchung.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            // MANDANT comes from faktoren, not from field 0 of the line, so every
                            // posting carries the new client number whatever the source row held.
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            // iBuKrDataView_Adapter is 0 for every posting, because nothing in
                            // this method assigns it another value.
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
                            // This is the same supplier clearing account whose own rows were
                            // passed over during collection, so its rows never produce an opening
                            // posting against itself.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            // Example: EbSaldo -1000.00 gives BETRAG -1000.00 on the supplier
                            // account against the clearing account.
                            buchung.BETRAG = saldo.EbSaldo;
                            buchung.WjMonat = 1;
                            // The booking date comes from the fiscal month. It is written and read
                            // back as a short date string, so both steps use the current culture.
                            // Calendar month and year are then taken from that date, which lets
                            // fiscal month 1 fall in a different calendar month.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // The document number is account plus fiscal month. The debit and
                            // credit postings of the same month, and the opening posting in month
                            // 1, therefore share one number.
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            // Postings are appended, so entries already in ListeBuchung stay. This
                            // method adds its postings by company code, then account, then month.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Monthly movements use key "4" against the general clearing account.
                        // Debits are written with a positive amount and credits with a negative
                        // amount, and a month with zero movement writes nothing.
                        if (saldo.Soll01 != 0)
                        {
                            // Soll01 is set only from a difference of zero or more, so a debit
                            // posting that passes the check above always has a positive amount.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Example: Soll01 250.00 for account 70001 gives BETRAG 250.00,
                            // WjMonat 1 and document number "70001_1".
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

                        // The debit and credit checks run independently, so one, both or neither
                        // of the month-1 movement postings may be written.
                        if (saldo.Haben01 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A credit movement is stored as a positive value in Haben and is
                            // negated here. Example: Haben01 500.00 gives BETRAG -500.00.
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

                        //**********02
                        if (saldo.Soll02 != 0)
                        {
                            // From month 2 on, each block repeats the month-1 steps with only
                            // WjMonat and the Soll or Haben field changed; a field added to
                            // postings has to be set in the opening block and in every monthly
                            // block to keep them alike.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll02;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // The document number does not include the company code, so the same
                            // account in two company codes produces equal numbers such as
                            // "70001_2".
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Within a month the debit posting is appended before the credit posting,
                        // and that order is what ListeBuchung receives.
                        if (saldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //**********03
                        if (saldo.Soll03 != 0)
                        {
                            // Soll03 and Haben03 can both be non-zero only if two rows of this
                            // account and company code carried period 3; both postings are then
                            // written.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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

                        if (saldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            // BUCHUNGSKREIS takes the 0 from iBuKrDataView_Adapter, not
                            // saldo.BuKr, so the company code of the source rows is not carried in
                            // the posting.
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //********04
                        if (saldo.Soll04 != 0)
                        {
                            // The amount was already rounded to two decimals when it was derived,
                            // so no further rounding happens here. Example: a difference of
                            // 300.004999 was stored as 300.00.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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

                        // Haben04 is set only from a negative difference and holds its positive
                        // size, so after negation the amount of this posting is always below zero.
                        if (saldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******05
                        if (saldo.Soll05 != 0)
                        {
                            // A written month-5 debit always has a positive amount, because Soll05
                            // takes only differences of zero or more and zero is filtered out
                            // above.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // The credit and debit postings of a month share counter account, document
                        // number and date; only the sign of BETRAG tells them apart.
                        if (saldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******06
                        if (saldo.Soll06 != 0)
                        {
                            // Each posting asks BuchungsMonat for its own date, passing the fiscal
                            // month it carries, so debit and credit of one month are given the
                            // same argument.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // Every monthly posting gets the same text "Monatsvortrag aus
                        // Saldenliste", so only WjMonat and BELEGNR show which month a posting
                        // belongs to.
                        if (saldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******07
                        if (saldo.Soll07 != 0)
                        {
                            // AltKonto carries the old account as digits without leading zeros, as
                            // produced when the row was parsed, so it can differ from the spelling
                            // in the source line, e.g. "000470011" appears as "470011".
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // GEGENKONTO is the text form of the faktoren value, the same form used in
                        // the clearing-account comparisons during collection.
                        if (saldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******08
                        if (saldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // KaldenderJahrMonat is written as plain integer text without a leading
                        // zero, e.g. "8", and KaldenderJahrJahr as the four-digit year.
                        if (saldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******09
                        if (saldo.Soll09 != 0)
                        {
                            // Example: two period 9 rows giving Soll09 12.40 and Haben09 3.10
                            // produce two postings, +12.40 and -3.10, both numbered "70001_9" for
                            // account 70001.
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // ListeBuchung receives each posting without a lookup for an existing
                        // entry with the same document number, unlike the hint list during
                        // collection.
                        if (saldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******10
                        if (saldo.Soll10 != 0)
                        {
                            // For months 10 to 12 the document number gets a two-digit suffix such
                            // as "70001_10", while months 1 to 9 get one digit such as "70001_9".
                            buchung = new Buchung();
                            ukto = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // Like every credit block, this one runs independently of the debit block
                        // above it, so a month-10 debit does not suppress a month-10 credit.
                        if (saldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******11
                        if (saldo.Soll11 != 0)
                        {
                            // BELEGDATUM and BUCHUNGSDATUMTAG hold the same short date string, so
                            // both follow the current culture's date format.
                            buchung = new Buchung();
                            ukto = new Unterkonto();


                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // Month 11 is the last month whose amounts come from a single period;
                        // month 12 below also holds periods 13 to 15.
                        if (saldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        //***********

                        //*******12
                        if (saldo.Soll12 != 0)
                        {
                            // The month 12 amount already includes periods 13 to 15.
                            buchung = new Buchung();
                            // Periods 13 to 15 have no posting blocks of their own; their amounts
                            // appear only inside this month-12 posting and the credit posting that
                            // follows.
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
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
                        // Example: Haben12 40.00 and Haben14 10.00 became Haben12 50.00 when
                        // folded, written here as BETRAG -50.00 with WjMonat 12.
                        if (saldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            ukto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = iBuKrDataView_Adapter;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = iUKTOAlt;
                            buchung.KONTO = iUKTONeu;
                            buchung.UKONTO_KONTO = iUKTOAlt_Uktonr;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben12 * -1;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // This is the last possible posting for the account in this company
                            // code; the next account group starts with a fresh Saldo and empty
                            // posting values.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        //***********
                    }
                }
            }
        }
    }
}
