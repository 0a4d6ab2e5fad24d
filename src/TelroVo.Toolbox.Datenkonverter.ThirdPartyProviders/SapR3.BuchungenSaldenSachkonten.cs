/*
 * Converts a general-ledger trial balance, exported as text lines, into import bookings. Each line
 * is parsed into a SapSusa record, trying tab first and falling back to semicolon, and the records
 * are grouped by account. Each entry of listeOriginalBuchungskreise then walks every group and
 * maps the old account through Faktoren and the old Kontenrahmen. It collects, per month, the
 * difference between each row's period balance and its opening balance as debit and credit totals
 * on a Saldo. Results leave the method only through ListeBuchung on the passed import and the
 * Liste_Hinweis_Konten_Buchungen hint list.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP;

using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {

        /// <summary>
        /// Turns the exported trial-balance lines into bookings for each company code listed in
        /// listeOriginalBuchungskreise. First every data line is parsed into a SapSusa record. The
        /// records are then grouped by account. For each company code and account pair, the method
        /// emits one opening-balance booking plus one debit and/or one credit booking per month
        /// against the clearing accounts. Rows the account mapping rejects go to
        /// ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen and produce no booking.
        /// Accepted bookings are appended to thirdPartyProvidersImport.ListeBuchung, so calling
        /// this twice with the same input adds every booking twice.
        /// </summary>
        private void Buchungen_SaldenSachkonten(List<string> listeOriginalSaldenlisteSachkonten, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // One reader variable serves the up to three parses a line can need. Each parse builds
            // a new StringReader over the unchanged line text and drops it afterwards.
            StringReader reader;
            // Amounts are parsed with en-US rules, so the point is the decimal separator and the
            // comma groups thousands. Under this culture "1,234.50" reads as 1234.5, whatever
            // culture the machine runs under.
            CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            // Holds one record per accepted data line, in input order. GroupBy below keeps that
            // order inside each account, and that is the order in which the period rows are read
            // back.
            List<SapSusa> listeSachkontensalden = new List<SapSusa>();
            // With an empty input list no record is built and no group forms, so the company-code
            // loop writes neither bookings nor hints.
            for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count; i++)
            {
                // Reset for each line, so a value from the previous line can never be indexed by
                // mistake. Both branches below assign it before it is used.
                string[] fields = null;
                try
                {
                    // The first attempt honours quoted fields, so a tab inside quotes stays part
                    // of the field. TextFieldParser throws when a quoted field is malformed. The
                    // catch block below then reparses the same line with quote handling switched
                    // off, so such a line is still read instead of aborting the whole import.
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    // ReadFields is called once, so only the first record of the string is parsed.
                    // The using block disposes the parser whether or not ReadFields throws.
                    using (TextFieldParser parser = new TextFieldParser(reader))
                    {
                        parser.TextFieldType = FieldType.Delimited;
                        // Tab is the only delimiter here, so a semicolon-separated line comes back
                        // as a single field and is picked up by the single-field check further
                        // down.
                        parser.SetDelimiters("\t");
                        parser.HasFieldsEnclosedInQuotes = true;
                        fields = parser.ReadFields();
                    }
                    reader.Dispose();
                    reader = null;
                    // ReadFields returns null when there is no line to read. Such a line is
                    // skipped and never reaches the field indexing below.
                    if (fields == null) { continue; }
                    // Any quote characters left inside the fields are removed, so the numeric
                    // conversions below see bare digits.
                    for (int t = 0; t < fields.Length; t++) { fields[t] = fields[t]?.Replace('"'.ToString(), ""); }
                }
                catch (Exception ex)
                {
                    // Fallback for lines the quoted parse rejected. Quotes are treated as ordinary
                    // characters here and stripped afterwards.
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    // This parse already runs inside the catch block, so an exception thrown here
                    // is not caught and ends the whole method.
                    using (TextFieldParser parser = new TextFieldParser(reader))
                    {
                        parser.TextFieldType = FieldType.Delimited;
                        parser.SetDelimiters("\t");
                        // With quotes off, a tab between quote marks splits the field, so such a
                        // line can yield more fields than the quoted parse would.
                        parser.HasFieldsEnclosedInQuotes = false;
                        fields = parser.ReadFields();
                    }
                    reader.Dispose();
                    reader = null;
                    // A null result skips the line here too, before the single-field check below
                    // could read fields.Length.
                    if (fields == null) { continue; }
                    for (int t = 0; t < fields.Length; t++) { fields[t] = fields[t]?.Replace('"'.ToString(), ""); }
                }

                // A single field means the line contained no tab. The same line is then read again
                // as a semicolon-separated export, so tab-separated and semicolon-separated files
                // both load.
                if (fields.Length == 1)
                {
                    // The one-field tab result is dropped. From here on only the semicolon parse
                    // counts, even when it also yields a single field.
                    fields = null;
                    // The parser rereads the original line text, not the tab result, so the quote
                    // characters are still there for it to handle.
                    reader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    using (TextFieldParser parser = new TextFieldParser(reader))
                    {
                        parser.TextFieldType = FieldType.Delimited;
                        // Unlike the two tab parses, this one runs outside the try and strips no
                        // quotes afterwards. Any quote characters the parser leaves in a field
                        // stay there for the numeric conversions below.
                        parser.SetDelimiters(";");
                        parser.HasFieldsEnclosedInQuotes = true;
                        fields = parser.ReadFields();
                    }
                    reader.Dispose();
                    reader = null;
                }

                // A new record for each line. It reaches the list only when both the integer test
                // and the fiscal-year test pass.
                SapSusa sapSusa = new SapSusa();
                // x only serves the integer test on field 0. The client number is converted again
                // from the same text below.
                Int64 x;
                // Only lines whose first field is an integer are treated as data. Header, title
                // and total lines fail this test and are dropped without any error.
                if (Int64.TryParse(fields[0], out x))
                {
                    // Lines whose fiscal year is below 2000 are ignored, and so are lines whose
                    // field 2 is missing or not numeric.
                    if (fields.Length > 2 && Int64.TryParse(fields[2], out long wj) && wj >= 2000)
                    {
                        // Fields are read by fixed position: Mandant, Buchungskreis, Wj, Periode,
                        // Konto, Vorzeichen, EbSaldo, Saldoperiode and Waehrung in fields 0 to 8.
                        // Only fields 0 and 2 are tested first, so a line that passes needs at
                        // least nine fields. Convert throws on non-numeric text in the numeric
                        // fields, and nothing in this loop catches that.
                        sapSusa.Mandant = Convert.ToInt64(fields[0]);
                        // Buchungskreis must fit in an int, while Mandant, Wj and Konto must fit
                        // in an Int64. A larger number makes Convert throw an OverflowException.
                        sapSusa.Buchungskreis = Convert.ToInt32(fields[1]);
                        sapSusa.Wj = Convert.ToInt64(fields[2]);
                        // Periode is stored as read. A value outside 1 to 15 still reaches the
                        // list and is only dropped later, when none of the period branches matches
                        // it.
                        sapSusa.Periode = Convert.ToInt32(fields[3]);
                        // Leading zeros are lost here, so "0004400" and "4400" become the same
                        // account 4400, both for grouping and for AltKonto.
                        sapSusa.Konto = Convert.ToInt64(fields[4]);
                        // The signs of the amounts are taken from minus characters inside fields 6
                        // and 7 below, not from this sign field.
                        sapSusa.Vorzeichen = fields[5];
                        String ebSaldoVorzeichen = "";
                        // The sign is taken from a minus anywhere in the text, so leading and
                        // trailing minus signs both count. The minus is removed before conversion
                        // and then reapplied. For example "1,234.50-" becomes -1234.5, while
                        // "1,234.50" stays +1234.5. A negative value is labelled "H" (credit), a
                        // positive one "S" (debit).
                        if (fields[6].Contains('-')) { ebSaldoVorzeichen = "H"; } else { ebSaldoVorzeichen = "S"; }
                        sapSusa.EbSaldo = Convert.ToDouble(fields[6].Replace("-", ""), enUS);
                        if (ebSaldoVorzeichen == "H") { sapSusa.EbSaldo *= -1; }
                        String SaldoperiodeVorzeichen = "";
                        // Same sign handling as for the opening balance, applied to the period
                        // balance in field 7.
                        if (fields[7].Contains('-')) { SaldoperiodeVorzeichen = "H"; } else { SaldoperiodeVorzeichen = "S"; }
                        // For example "250.00-" gives Saldoperiode -250 and "3,000" gives +3000.
                        sapSusa.Saldoperiode = Convert.ToDouble(fields[7].Replace("-", ""), enUS);
                        if (SaldoperiodeVorzeichen == "H") { sapSusa.Saldoperiode *= -1; }
                        sapSusa.Waehrung = fields[8];
                        listeSachkontensalden.Add(sapSusa);
                    }
                }
            }

            // nach Kontonummer gruppieren (zweiter Durchlauf)
            IEnumerable<IGrouping<Int64, SapSusa>> query = listeSachkontensalden.GroupBy(position => position.Konto, Group => Group).Select(Group => Group);
            // Each company-code entry is processed on its own. Only the text before the first
            // space is used as the code, and it must convert to an int. For example "1000
            // Hauptwerk" selects code 1000.
            for (int i = 0; i < listeOriginalBuchungskreise.Count; i++) // jeder gültige Buchungskreis bekommt eine eigene Bearbeitung
            {
                // Every entry walks all account groups, so an entry listed twice emits every
                // booking and hint of its code twice. An entry whose first part is not an integer
                // makes Convert.ToInt32 throw at the first comparison below. One that starts with
                // a space is such a case, because it yields an empty first element.
                string[] buchungskreisArray = listeOriginalBuchungskreise[i].Split(' ');
                string buchungskreisString = buchungskreisArray.ElementAt(0);
                // Every account group is walked once per company code. The Saldo, Konto and Ukonto
                // values start fresh for each pair, so amounts never carry over from one company
                // code or account to the next.
                foreach (IGrouping<Int64, SapSusa> grouping in query)
                {
                    // Collects the month totals of one account for the current company code.
                    // Because it is new for each group, it only ever holds this pair's rows.
                    Saldo saldo = new Saldo();
                    // The same Unterkonto instance is passed to the mapping for every row of this
                    // group in this pass.
                    Unterkonto unterkonto = new Unterkonto();
                    Buchung buchung = new Buchung();
                    int buchungskreis = 0;
                    // These hold the mapping of the last accepted row. Every row of a group
                    // carries the same old account, so each later accepted row overwrites these
                    // values.
                    string altKonto = string.Empty, Konto = string.Empty, Ukonto = string.Empty;
                    List<SapSusa> groupingList = new List<SapSusa>();
                    // The group is copied to a list so its rows can be read by index in period
                    // order of the export.
                    foreach (SapSusa gruppe in grouping) { groupingList.Add(gruppe); }
                    // Export order matters only for two things: which accepted row sets altKonto,
                    // Konto and Ukonto last, and which row first fills the opening balance.
                    for (int j = 0; j < groupingList.Count; j++)
                    {
                        // BuKr is set only by rows of the current company code. After the loop it
                        // therefore holds that code whenever any row of the group belongs to it,
                        // and that value is what the emit check further down compares against.
                        // Rows of other company codes are passed over here. They are handled in
                        // the outer loop's pass for their own code.
                        if (groupingList[j].Buchungskreis == Convert.ToInt32(buchungskreisString))
                        {
                            saldo.BuKr = groupingList[j].Buchungskreis;
                            buchung = new Buchung();
                            // Konto is already an Int64, so this yields its decimal text; for
                            // example 4400 becomes "4400".
                            buchung.AltKonto = Convert.ToInt64(groupingList[j].Konto).ToString();
                            double altKontoDoubleWert;
                            // The round trip through double leaves integer text such as "4400" as
                            // it is. That text is what the skip check and the mapping read.
                            if (double.TryParse(buchung.AltKonto, out altKontoDoubleWert)) { buchung.AltKonto = altKontoDoubleWert.ToString(); }
                            bool skipAltKonto = false;
                            double skip;
                            // Accounts that the old chart of accounts marks to be skipped are left
                            // out completely. They produce neither a booking nor a hint entry.
                            if (double.TryParse(buchung.AltKonto, out skip)) { skipAltKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); } else { skipAltKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); }
                            // BuKr was already set above, so a group whose rows are all skipped
                            // still matches the company code in the emit check. Only its empty
                            // Konto keeps it from writing bookings.
                            if (!skipAltKonto)
                            {
                                // Maps the old account to the new one through the factors and the
                                // old chart of accounts. A rejected mapping is recorded for
                                // display and leaves Konto empty unless an earlier row of the
                                // group was accepted.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                // The hint is added once per rejected row and per company-code
                                // pass, so an account rejected in its twelve period rows adds
                                // twelve hint entries for that code. A rejected row leaves the
                                // Saldo untouched.
                                if (buchung.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); } else
                                {
                                    // The values of the last accepted row are kept for the
                                    // bookings emitted after the loop.
                                    altKonto = buchung.AltKonto;
                                    Konto = buchung.KONTO;
                                    // UKONTO_KONTO is taken as the mapping call left it. This
                                    // method never assigns it on the row's buchung.
                                    Ukonto = buchung.UKONTO_KONTO;
                                    // Accounts mapped onto one of the three clearing accounts
                                    // (debtor, creditor, general ledger) get no period amounts.
                                    // This prevents bookings from a clearing account against
                                    // itself. Konto is still set, however, so the emit block below
                                    // can still run for them with zero amounts and write nothing.
                                    if (buchung.KONTO != faktoren.Neu_Skr_Sv_Deb.ToString())
                                    {
                                        // The clearing accounts are compared as text, so KONTO
                                        // must equal the factor's ToString output exactly for the
                                        // row to be left without amounts.
                                        if (buchung.KONTO != faktoren.Neu_Skr_Sv_Kred.ToString())
                                        {
                                            if (buchung.KONTO != faktoren.Neu_Skr_Sv_Sach.ToString())
                                            {
                                                // The monthly movement is the period balance minus
                                                // the opening balance, rounded to cents. For
                                                // example, with an opening balance of 1000.00 and a
                                                // period balance of 1250.00 the month gets Soll
                                                // 250.00. With a period balance of 900.00 it gets
                                                // Haben 100.00. Credit movements are stored as
                                                // positive numbers. Every row carries the opening
                                                // balance, so it is stored on the Saldo from any row
                                                // while EbSaldo is still zero, also without a
                                                // period-1 row; the period-1 row stores it again,
                                                // and the opening booking below uses it. Periods
                                                // outside 1 to 15 are ignored.
                                                if (saldo.EbSaldo == 0) saldo.EbSaldo = groupingList[j].EbSaldo;
                                                // For period 1, saldo.EbSaldo is overwritten with
                                                // the row's own value before the subtraction, so it
                                                // is measured like every other period. Each month is
                                                // measured against the opening balance of the same
                                                // row, not against the previous month. The += means
                                                // duplicate rows add up: two period-1 rows with a
                                                // movement of 50.00 each give Soll01 100.00. The
                                                // group is keyed only by account, so rows of
                                                // different fiscal years also fall into the same
                                                // months.
                                                if (groupingList[j].Periode == 1) { saldo.EbSaldo = groupingList[j].EbSaldo; double saldo01 = Math.Round(groupingList[j].Saldoperiode - saldo.EbSaldo, 2); if (saldo01 < 0) { saldo.Haben01 += saldo01 * -1; } else { saldo.Soll01 += saldo01; } }
                                                else if (groupingList[j].Periode == 2) { double ebsaldo = groupingList[j].EbSaldo; double saldo02 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo02 < 0) { saldo.Haben02 += saldo02 * -1; } else { saldo.Soll02 += saldo02; } }
                                                else if (groupingList[j].Periode == 3) { double ebsaldo = groupingList[j].EbSaldo; double saldo03 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo03 < 0) { saldo.Haben03 += saldo03 * -1; } else { saldo.Soll03 += saldo03; } }
                                                else if (groupingList[j].Periode == 4) { double ebsaldo = groupingList[j].EbSaldo; double saldo04 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo04 < 0) { saldo.Haben04 += saldo04 * -1; } else { saldo.Soll04 += saldo04; } }
                                                else if (groupingList[j].Periode == 5) { double ebsaldo = groupingList[j].EbSaldo; double saldo05 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo05 < 0) { saldo.Haben05 += saldo05 * -1; } else { saldo.Soll05 += saldo05; } }
                                                else if (groupingList[j].Periode == 6) { double ebsaldo = groupingList[j].EbSaldo; double saldo06 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo06 < 0) { saldo.Haben06 += saldo06 * -1; } else { saldo.Soll06 += saldo06; } }
                                                else if (groupingList[j].Periode == 7) { double ebsaldo = groupingList[j].EbSaldo; double saldo07 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo07 < 0) { saldo.Haben07 += saldo07 * -1; } else { saldo.Soll07 += saldo07; } }
                                                else if (groupingList[j].Periode == 8) { double ebsaldo = groupingList[j].EbSaldo; double saldo08 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo08 < 0) { saldo.Haben08 += saldo08 * -1; } else { saldo.Soll08 += saldo08; } }
                                                else if (groupingList[j].Periode == 9) { double ebsaldo = groupingList[j].EbSaldo; double saldo09 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo09 < 0) { saldo.Haben09 += saldo09 * -1; } else { saldo.Soll09 += saldo09; } }
                                                else if (groupingList[j].Periode == 10) { double ebsaldo = groupingList[j].EbSaldo; double saldo10 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo10 < 0) { saldo.Haben10 += saldo10 * -1; } else { saldo.Soll10 += saldo10; } }
                                                else if (groupingList[j].Periode == 11) { double ebsaldo = groupingList[j].EbSaldo; double saldo11 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo11 < 0) { saldo.Haben11 += saldo11 * -1; } else { saldo.Soll11 += saldo11; } }
                                                else if (groupingList[j].Periode == 12) { double ebsaldo = groupingList[j].EbSaldo; double saldo12 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo12 < 0) { saldo.Haben12 += saldo12 * -1; } else { saldo.Soll12 += saldo12; } }
                                                else if (groupingList[j].Periode == 13) { double ebsaldo = groupingList[j].EbSaldo; double saldo13 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo13 < 0) { saldo.Haben13 += saldo13 * -1; } else { saldo.Soll13 += saldo13; } }
                                                else if (groupingList[j].Periode == 14) { double ebsaldo = groupingList[j].EbSaldo; double saldo14 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo14 < 0) { saldo.Haben14 += saldo14 * -1; } else { saldo.Soll14 += saldo14; } }
                                                else if (groupingList[j].Periode == 15) { double ebsaldo = groupingList[j].EbSaldo; double saldo15 = Math.Round(groupingList[j].Saldoperiode - ebsaldo, 2); if (saldo15 < 0) { saldo.Haben15 += saldo15 * -1; } else { saldo.Soll15 += saldo15; } }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Periods 13 to 15 (special periods) are folded into month 12 and then
                    // cleared, so at most twelve monthly bookings per side are emitted. For
                    // example Soll12 100.00 plus Soll13 20.00 gives Soll12 120.00.
                    saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
                    // Zeroing right after the fold leaves each special-period amount in month 12
                    // only, and none of the emit blocks below reads Soll13 to Soll15.
                    saldo.Soll13 = 0;
                    saldo.Soll14 = 0;
                    saldo.Soll15 = 0;
                    // Rounding after the sum removes binary residue left by the additions; for
                    // example 0.1 plus 0.2 gives 0.3 instead of 0.30000000000000004.
                    saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
                    saldo.Haben13 = 0;
                    saldo.Haben14 = 0;
                    saldo.Haben15 = 0;
                    // Bookings are only written when a row of the group belongs to the
                    // current company code and at least one row of the group mapped to a new
                    // account. If every row was skipped or rejected, Konto stays empty and nothing
                    // is written.
                    if (saldo.BuKr == Convert.ToInt32(buchungskreisString) && !string.IsNullOrEmpty(Konto))
                    {
                        // Opening-balance booking with posting key 7, against the general-ledger
                        // clearing account, dated in fiscal month 1. The amount keeps its sign, so
                        // a credit opening balance is booked as a negative amount.
                        if (saldo.EbSaldo != 0)
                        {
                            // Every booking is a new object, so the entries added to ListeBuchung
                            // share no instance with each other.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            // The client number comes from the factors, not from the Mandant
                            // parsed from the export. Every booking written by one call therefore
                            // reads this same factor.
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            // buchungskreis is set to 0 above and not changed anywhere in this
                            // method, so every booking produced here carries 0 as its company
                            // code.
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            // Posting key 7 is used only for this opening booking. Every monthly
                            // booking below uses 4.
                            buchung.BUCHUNGSSL = "7";
                            // AltKonto, KONTO and UKONTO_KONTO come from the last accepted row of
                            // the group, not from a fresh mapping call.
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            // Example: an opening balance exported as "5,000.00-" was parsed to
                            // -5000 and is booked here as BETRAG -5000 against Neu_Skr_Sv_Sach.
                            buchung.BETRAG = saldo.EbSaldo;
                            // The opening booking always falls in fiscal month 1, whichever
                            // periods the account's rows cover.
                            buchung.WjMonat = 1;
                            // The posting date is written as a short date string and then read
                            // back with DateTime.Parse. Both steps use the current culture, so the
                            // round trip is consistent on a single machine. This gives the
                            // calendar month and year of the fiscal month.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            // Month and year are stored as plain int text without leading zeros,
                            // so the third month is "3", not "03".
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            // Parses the same string a second time to get the year, so month and
                            // year always come from one date.
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // The document date always equals the posting date in the bookings
                            // written here.
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // The document number is the new account plus the fiscal month, for
                            // example "4400_1". The opening booking and both monthly bookings of
                            // month 1 share this number, as do the debit and credit bookings of
                            // any month.
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            // This text sets the opening booking apart from the monthly bookings,
                            // which all carry Monatsvortrag aus Saldenliste.
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            // Reached only when the opening balance is not zero. A zero opening
                            // balance writes no opening booking, but the monthly blocks below
                            // still run.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Monthly bookings use posting key 4 against the general clearing account.
                        // A debit movement is booked as a positive amount.
                        if (saldo.Soll01 != 0)
                        {
                            // Each non-zero month and side adds one booking. One account can
                            // therefore add up to 24 monthly bookings plus the opening booking per
                            // company code.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            // Posting key 4 is shared by debit and credit movements. The side
                            // shows only in the sign of BETRAG.
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
                            // Monthly bookings take their counter account from
                            // Neu_Skr_VerrechnungsKonto. This is a different factor field from the
                            // Neu_Skr_Sv_Sach used for the opening booking.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Soll01 was rounded to cents when it was formed, so BETRAG carries
                            // the rounded debit movement of fiscal month 1 unchanged.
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
                        // A credit movement is stored as a positive value, so it is negated here.
                        // The import therefore sees credits as negative amounts, for example
                        // Haben01 100.00 becomes -100.00.
                        if (saldo.Haben01 != 0)
                        {
                            // Debit and credit of the same month can both be non-zero when several
                            // period-1 rows move in opposite directions. For example, movements of
                            // +50.00 and -20.00 give Soll01 50.00 and Haben01 20.00, booked as two
                            // postings rather than one net +30.00.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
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
                        // Months 2 to 11 repeat the month-1 pattern. The positive debit comes
                        // first and the negated credit second, each with its own fiscal month in
                        // WjMonat and in the document number.
                        if (saldo.Soll02 != 0)
                        {
                            // Month 2 follows the month-1 debit block field for field. Only BETRAG
                            // and WjMonat differ, and with WjMonat the date and the document
                            // number.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll02;
                            // WjMonat 2 feeds both the BuchungsMonat lookup and the "_2" suffix of
                            // the document number.
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Within one account, entries appear in ListeBuchung in this order:
                        // opening, month-1 debit, month-1 credit, month-2 debit, month-2 credit
                        // and so on. Accounts follow the order of their first row in the export,
                        // and company codes follow the order of listeOriginalBuchungskreise.
                        if (saldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Soll03 sums the debit movements of every period-3 row of this account
                        // and company code, because the period branches add with +=.
                        if (saldo.Soll03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Haben03 sums the credit movements the same way. Debit and credit of a
                        // month are kept apart and are not netted before booking.
                        if (saldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Every monthly block copies the same eight values: MANDANT,
                        // BUCHUNGSKREIS, BUCHUNGSSL, AltKonto, KONTO, UKONTO_KONTO, GEGENKONTO and
                        // BUCHUNGSTEXT. Only BETRAG, WjMonat and the values derived from WjMonat
                        // change, so a change to one block has to be made in all twenty-four.
                        if (saldo.Soll04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // A month whose debit and credit are both zero adds nothing. No empty
                        // placeholder booking is written for it.
                        if (saldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // The exact comparison with zero works on rounded values. A movement below
                        // half a cent, such as 0.004, was rounded to 0 and writes no booking.
                        if (saldo.Soll05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Example: a period-5 balance of 700.00 against an opening balance of
                        // 1000.00 gives a movement of -300.00. That becomes Haben05 300.00 and is
                        // booked here as BETRAG -300.00.
                        if (saldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Example with a credit opening balance: EbSaldo -500.00 and a period-6
                        // balance of -200.00 give -200.00 minus -500.00, which is 300.00. That is
                        // stored as Soll06 300.00 and booked as +300.00.
                        if (saldo.Soll06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // The month-6 credit uses the same counter account as the debit. It
                        // differs only in BETRAG, which is taken from Haben06 and negated.
                        if (saldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // The document number for month 7 is the new account plus "_7". Only the
                        // account and the fiscal month go into it, not the company code or the
                        // fiscal year.
                        if (saldo.Soll07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // The booking is added to the list on the passed import object, so
                        // ListeBuchung must already exist there before this method runs.
                        if (saldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // BELEGNR is built from the new account, so two old accounts mapped to the
                        // same new account produce equal document numbers in the same month.
                        if (saldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // AltKonto on each booking is the old account text from the last accepted
                        // row. That keeps the booking traceable to the account number in the
                        // export.
                        if (saldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // UKONTO_KONTO is copied unchanged onto the debit and the credit bookings
                        // of every month.
                        if (saldo.Soll09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // BUCHUNGSTEXT is the same for every monthly booking, so among the text
                        // fields only WjMonat and BELEGNR tell the months apart.
                        if (saldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Posting date and document date come from a fresh BuchungsMonat call for
                        // each booking rather than from a shared value.
                        if (saldo.Soll10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // KaldenderJahrMonat and KaldenderJahrJahr are read from the returned
                        // date, not copied from WjMonat. They show whatever calendar month and
                        // year BuchungsMonat assigns to fiscal month 10.
                        if (saldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Soll11 is read as the period loop left it, because the fold above
                        // changed only months 12 to 15.
                        if (saldo.Soll11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // The month-11 credit is the last single-period booking. The two month-12
                        // blocks below hold folded totals.
                        if (saldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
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
                        // Month 12 also carries the totals of the special periods 13 to 15 that
                        // were folded in above.
                        if (saldo.Soll12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Soll12 250.00, Soll14 40.00 and Soll15 10.00 were folded to
                            // 300.00 and are booked here as +300.00.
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
                        // The month-12 credit includes the credits of periods 13 to 15 and is
                        // negated like the other credit bookings.
                        if (saldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = altKonto;
                            buchung.KONTO = Konto;
                            buchung.UKONTO_KONTO = Ukonto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Example: Haben12 30.00 and Haben13 5.00 were folded to 35.00 and are
                            // booked here as -35.00.
                            buchung.BETRAG = saldo.Haben12 * -1;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // This is the last possible booking for this account and company code.
                            // The group loop then moves on to the next account with a new Saldo
                            // and empty mapping values.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                }
            }
        }

    }
}
