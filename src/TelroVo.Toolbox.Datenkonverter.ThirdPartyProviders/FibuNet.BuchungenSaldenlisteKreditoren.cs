/*
 * Converts a semicolon-separated creditor balance list into booking records. Each row's old
 * creditor number is normalised, checked against the old chart of accounts and mapped to a new
 * account. Rows that are skipped, rejected or mapped onto one of the three counter-accounts
 * produce no bookings. Otherwise the opening balance and twenty-four monthly debit and credit
 * values are parsed into a Saldo. Each nonzero value becomes one Buchung appended to
 * thirdPartyProvidersImport.ListeBuchung, and rejected mappings are collected in the static hint
 * list. Column positions come from Dict_Saldenliste_Kreditoren, which must be filled before the
 * call. A failing row is reported through ErrorResult, which decides whether to continue or stop.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {
        #region - Buchungen_SaldenlisteKreditoren
        /// <summary>
        /// Works by side effect only: bookings go to thirdPartyProvidersImport.ListeBuchung and
        /// rejected accounts to the static hint list. faktoren supplies the client number,
        /// counter-accounts, number ranges, multipliers and the date for each fiscal month.
        /// kontenrahmen_Alt decides which old accounts are skipped and feeds the account mapping.
        /// An early return from the catch leaves the remaining rows unprocessed and list uncleared.
        /// </summary>
        private void Buchungen_SaldenlisteKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Splits the file on ";" using the class-level encoding, giving one string array of
            // fields per row. The fields can still carry double quotes, which is why every read
            // below strips '"' before converting.
            List<string[]> list = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // One-based row counter passed to ErrorResult. It is incremented before the try and
            // before any skip, so it counts every element of list, skipped rows included. For
            // example, the third array in list reports row 3.
            int iZeile = 0;
            // Rows are handled independently. Nothing carries over from one row to the next except
            // the entries appended to the shared lists.
            foreach (string[] s in list)
            {
                // Lese Daten aus, Daten in eigene Liste handhaben und ablegen
                Saldo saldo = new Saldo();
                // This first Buchung serves only as the carrier for the account lookup, with
                // AltKonto going in and KONTO, UKONTO_KONTO and Abgelehnt read out. Each booking
                // later gets its own fresh object.
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                // Nothing in this method assigns buchungskreis after this line, so every booking
                // produced here carries BUCHUNGSKREIS 0.
                int buchungskreis = 0;
                // konto, ukonto and ukonto_konto keep the lookup results: the normalised old
                // number, the new account and the sub-account value. They are needed because
                // buchung is replaced by a new object for each booking, and all three are stamped
                // onto every booking of the row.
                string konto = string.Empty;
                string ukonto_konto = string.Empty;
                string ukonto = string.Empty;
                iZeile++;
                // Any exception in the parsing and booking steps lands in the catch below together
                // with iZeile. Examples are a field index beyond the row's length, a non-numeric
                // amount, or a non-numeric old account reaching Convert.ToInt64.
                try
                {
                    // Reused as the out parameter of every column lookup. Its value is only
                    // meaningful directly after a TryGetValue call that returned true.
                    int index = 0;

                    #region - Ermitteln welche Konten aus Saldenliste wie weiter verarbeitet werden
                    // The column map is the same for every row. If "Kreditorennummer" is not in
                    // it, every row takes the else branch and the file yields no bookings at all.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Kreditorennummer", out index))
                    {
                        // Removes all double quotes from the field, so "\"00123\"" becomes "00123"
                        // before the numeric checks.
                        buchung.AltKonto = s[index].Replace("\"", string.Empty);
                        // Numeric creditor numbers are rewritten through double, so "00123"
                        // becomes 123 and then "123", dropping leading zeros. Non-numeric values
                        // are kept unchanged. Parsing follows the current culture.
                        if (double.TryParse(buchung.AltKonto, out _))
                        {
                            buchung.AltKonto = double.Parse(buchung.AltKonto).ToString();
                        }

                        // A numeric number is passed to the skip check as an integer string, so
                        // "123" stays "123". A non-numeric number is passed verbatim. A numeric
                        // value with a fractional part makes Convert.ToInt64(string) throw, and
                        // the row goes to the catch.
                        if (double.TryParse(buchung.AltKonto, out _) ? kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()) :
                        kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto))
                        {
                            // A skipped account produces no bookings and no hint entry. The row
                            // only advances iZeile.
                            continue;
                        }

                        // The return value of the mapping call becomes the new account as a
                        // string. Abgelehnt and UKONTO_KONTO are read from buchung immediately
                        // afterwards. The unterkonto passed in is the fresh instance created for
                        // this row.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        // A rejected mapping ends the row before any amount is parsed, so its
                        // balance columns are never read.
                        if (buchung.Abgelehnt == true)
                        {
                            // Liste_Hinweis_Konten_Buchungen is reached through the type name, so
                            // it is shared across instances and across calls. The rejected lookup
                            // object is stored there as it is.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        // From here on, the row's identity rests only on these three locals,
                        // because buchung is overwritten by the first booking that is created.
                        konto = buchung.AltKonto;
                        ukonto = buchung.KONTO;
                        ukonto_konto = buchung.UKONTO_KONTO;

                        // Compares the new account, as a string, with the string forms of the
                        // three counter-accounts that the opening-balance booking can choose. A
                        // row whose own account equals one of them is dropped entirely.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // Dropped rows add nothing to ListeBuchung and nothing to the hint
                            // list.
                            continue;
                        }
                    }
                    else
                    {
                        // Reached for every row when the creditor-number column is not configured.
                        continue;
                    }
                    #endregion

                    #region - Ermitteln welche Saldenwerte welcher Periode zugerechnet werden
                    // The opening-balance column is optional. If it is missing, EbSaldo keeps
                    // whatever the new Saldo holds, and the check before the opening-balance
                    // booking decides whether one is written.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.EB.ToString(), out index))
                    {
                        saldo.EbSaldo = Convert.ToDouble(s[index].Replace("\"", ""));
                        
                        // Splits the signed balance by sign. For example, 200 gives EbSoll 200 and
                        // -1500 gives EbHaben 1500. A zero balance takes the Soll branch with
                        // value 0.
                        if (saldo.EbSaldo >= 0)
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }
                        else
                        {
                            saldo.EbHaben = saldo.EbSaldo * -1;
                        }
                    }

                    // Debit columns MVZS01 to MVZS12 are stored unchanged in Soll01 to Soll12.
                    // Each column is optional, and a missing one leaves its field as the new Saldo
                    // holds it.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS01.ToString(), out index))
                    {
                        // For example, a field "\"1200,50\"" loses its quotes. Under a culture
                        // using comma decimals it parses to 1200.5; under a culture using period
                        // decimals the comma is a group separator and the result is 120050.
                        saldo.Soll01 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS02.ToString(), out index))
                    {
                        saldo.Soll02 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS03.ToString(), out index))
                    {
                        saldo.Soll03 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS04.ToString(), out index))
                    {
                        saldo.Soll04 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS05.ToString(), out index))
                    {
                        saldo.Soll05 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS06.ToString(), out index))
                    {
                        saldo.Soll06 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS07.ToString(), out index))
                    {
                        // The two-digit suffix of each column name is the fiscal month number
                        // later written to WjMonat, not a calendar month.
                        saldo.Soll07 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS08.ToString(), out index))
                    {
                        saldo.Soll08 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS09.ToString(), out index))
                    {
                        saldo.Soll09 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS10.ToString(), out index))
                    {
                        saldo.Soll10 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS11.ToString(), out index))
                    {
                        saldo.Soll11 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    // Last of the twelve debit reads. Together with the credit reads below, this
                    // makes up to twenty-four monthly values per row besides the opening balance.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZS12.ToString(), out index))
                    {
                        saldo.Soll12 = Convert.ToDouble(s[index].Replace("\"", ""));
                    }

                    // Credit columns are stored negated. A file value of 250 becomes Haben01 =
                    // -250, and a file value of -250 becomes 250. The booking step negates again,
                    // so the booked amount equals the file value.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH01.ToString(), out index))
                    {
                        // A missing credit column leaves Haben01 as the new Saldo holds it. The
                        // negation only applies to values actually read.
                        saldo.Haben01 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH02.ToString(), out index))
                    {
                        saldo.Haben02 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH03.ToString(), out index))
                    {
                        saldo.Haben03 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH04.ToString(), out index))
                    {
                        saldo.Haben04 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH05.ToString(), out index))
                    {
                        saldo.Haben05 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH06.ToString(), out index))
                    {
                        saldo.Haben06 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH07.ToString(), out index))
                    {
                        saldo.Haben07 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH08.ToString(), out index))
                    {
                        saldo.Haben08 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH09.ToString(), out index))
                    {
                        saldo.Haben09 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH10.ToString(), out index))
                    {
                        saldo.Haben10 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH11.ToString(), out index))
                    {
                        saldo.Haben11 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue(FibuNet_Saldenliste_Kreditoren.MVZH12.ToString(), out index))
                    {
                        // After this read the Saldo is complete. Everything below only turns its
                        // nonzero fields into bookings, in a fixed order.
                        saldo.Haben12 = Convert.ToDouble(s[index].Replace("\"", "")) * -1;
                    }
                    #endregion

                    // ukonto is only filled in the creditor-number branch, and every other path
                    // has already left the row. The check stops bookings for a mapping result
                    // whose string form is empty.
                    if (!string.IsNullOrEmpty(ukonto))
                    {
                        #region - EB-Buchung
                        // Exact comparison with zero on a double. Any nonzero parsed value,
                        // however small, yields a booking.
                        if (saldo.EbSaldo != 0)
                        {
                            // Each booking needs its own object because ListeBuchung stores
                            // references. Reusing one instance would make every entry show the
                            // values of the last booking.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            // Opening-balance bookings carry key "7", while every monthly booking
                            // below carries "4". These are the only two key values this method
                            // writes.
                            buchung.BUCHUNGSSL = "7";
                            // The old number is kept on each booking next to the new account, so
                            // both numbering schemes stay available downstream.
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;

                            // Chooses the counter-account from the old number scaled by faktoren's
                            // multipliers. For example, with both multipliers 1, Bis_Sachkonten
                            // 9999 and a debtor range of 10000 to 69999, old number 70001 fails
                            // both tests and gets Neu_Skr_Sv_Kred. Old number 500 would get
                            // Neu_Skr_Sv_Sach. A non-numeric old number throws here.
                            if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                             && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Reached only when the scaled number exceeds the Sachkonten limit
                                // and lies inside the debtor range, with both bounds inclusive.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                // Fallback for every number above the Sachkonten limit and outside
                                // the debtor range, including numbers below the debtor lower
                                // bound.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }

                            // The signed balance is booked directly. An opening balance of -1500
                            // produces BETRAG -1500 against the chosen counter-account.
                            buchung.BETRAG = saldo.EbSaldo;
                            // The opening balance is posted in fiscal month 1, the same month as
                            // the first monthly debit and credit bookings.
                            buchung.WjMonat = 1;
                            // The date comes from faktoren.BuchungsMonat for the fiscal month and
                            // is formatted as a short date in the current culture.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            // Parses the short-date string back with the same culture to fill the
                            // calendar month and year. These follow whatever date BuchungsMonat
                            // returned and can differ from WjMonat.
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // The document date is set equal to the booking date. No date from the
                            // file is used.
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // string + char + int concatenates, so account "70001" gives BELEGNR
                            // "70001_1". The opening-balance and month-1 bookings of the same
                            // account therefore share this number.
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            // Bookings are appended in a fixed order per row: opening balance
                            // first, then for each month 1 to 12 its debit booking followed by its
                            // credit booking.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        #endregion

                        #region - EingangsBuchungen
                        // Monthly debit booking: key "4", counter-account
                        // Neu_Skr_VerrechnungsKonto, amount Soll01 as read, fiscal month 1.
                        if (saldo.Soll01 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            // All monthly bookings use the same counter-account, unlike the
                            // opening-balance booking, which chooses one of three by number range.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The debit value goes in unchanged. A file value of 1200.5 gives
                            // BETRAG 1200.5, and a negative file value stays negative.
                            buchung.BETRAG = saldo.Soll01;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Checked independently of Soll01, so a month with both a debit and a
                        // credit value yields two bookings with the same BELEGNR.
                        if (saldo.Haben01 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Undoes the negation made at read time. For example, a file value of
                            // 250 was stored as -250 and is booked as 250, so credit amounts keep
                            // the file's sign.
                            buchung.BETRAG = saldo.Haben01 * -1;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Fiscal month 2 repeats the month-1 pattern. With account "70001" the
                        // document number becomes "70001_2".
                        if (saldo.Soll02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll02;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // For example, a month-2 credit field of -80 gives Haben02 = 80 and BETRAG
                        // -80, dated through BuchungsMonat(2).
                        if (saldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben02 * -1;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 3 debit. Only the amount field and WjMonat differ from the blocks
                        // before it; all other fields come from the row's shared locals.
                        if (saldo.Soll03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll03;
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // For example, month-3 credit field "\"45\"" gives Haben03 = -45 and
                        // BETRAG 45, with BELEGNR ending in "_3".
                        if (saldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben03 * -1;
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 4 debit. A zero or missing MVZS04 value adds no entry, so the list
                        // can hold fewer than twenty-five bookings per row.
                        if (saldo.Soll04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll04;
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 4 credit follows the double-negation rule: the booked amount
                        // equals the MVZH04 field value.
                        if (saldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben04 * -1;
                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 5 debit. The booking date comes from BuchungsMonat(5), so its
                        // calendar month follows faktoren rather than the number 5.
                        if (saldo.Soll05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll05;
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 5 credit. BETRAG = Haben05 * -1, where Haben05 already holds the
                        // negated file value.
                        if (saldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben05 * -1;
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 6 debit, document number "<account>_6", text "Monatsvortrag aus
                        // Saldenliste" like every monthly booking.
                        if (saldo.Soll06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll06;
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // For example, a month-6 credit field of 0.01 gives Haben06 = -0.01, which
                        // passes the nonzero test and is booked as 0.01.
                        if (saldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben06 * -1;
                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 7 debit. The new account, old number and sub-account value are
                        // copied from the locals captured after the mapping.
                        if (saldo.Soll07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll07;
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 7 credit. As in all credit blocks, the amount is negated twice
                        // between the file and BETRAG.
                        if (saldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben07 * -1;
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 8 debit. The calendar month and year are derived from the
                        // culture-formatted date string, as in every block.
                        if (saldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll08;
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 8 credit. It shares BELEGNR "<account>_8" with a month-8 debit
                        // booking when both are present.
                        if (saldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben08 * -1;
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 9 debit, built from Soll09 with WjMonat 9.
                        if (saldo.Soll09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll09;
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 9 credit, built from Haben09 with WjMonat 9.
                        if (saldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben09 * -1;
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 10 debit. WjMonat 10 makes BELEGNR end in "_10", for example
                        // "70001_10".
                        if (saldo.Soll10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll10;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 10 credit. An exception from the date handling here would leave
                        // the row's earlier bookings already in the list.
                        if (saldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben10 * -1;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 11 debit, dated through BuchungsMonat(11).
                        if (saldo.Soll11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll11;
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 11 credit. The booked amount equals the MVZH11 field value.
                        if (saldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben11 * -1;
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 12 debit, the last debit booking of the row.
                        if (saldo.Soll12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll12;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        // Month 12 credit is the last possible booking of a row. The next step is
                        // the next row or, after the last row, clearing list.
                        if (saldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = konto;
                            buchung.KONTO = ukonto;
                            buchung.UKONTO_KONTO = ukonto_konto;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Haben12 * -1;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + '_' + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        #endregion
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult receives the exception and the row number, and its result is
                    // compared by string form with "OK". OK continues with the next row. Any other
                    // result returns immediately, skipping the remaining rows and list.Clear.
                    // buchung here is either the lookup object or the most recently created
                    // booking, depending on where the failure happened.
                    if (buchung.ErrorResult(e, iZeile).ToString() == DialogResult.OK.ToString())
                    {
                        // Only the failing row is abandoned. Bookings already added from earlier
                        // rows, or earlier from this row, remain in the lists.
                        continue;
                    }
                    else
                    {
                        // Ends the whole conversion. Rows after iZeile are never read, and
                        // everything added so far stays in ListeBuchung and the hint list.
                        return;
                    }
                }
            }

            // Empties the parsed row list once the loop has run to completion. It is not reached
            // after an abort from the catch.
            list.Clear();
        }
        
        #endregion

    }
}
