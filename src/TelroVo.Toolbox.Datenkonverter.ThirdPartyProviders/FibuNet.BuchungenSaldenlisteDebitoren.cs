/*
 * Turns a semicolon-separated customer balance list into booking records for the new chart of
 * accounts. For each row, the old customer number is normalised, checked against the skip list and
 * resolved to a new account. Skipped rows and rows that resolve to an offset account are dropped,
 * and rejected ones go to the shared note list. For the remaining rows, the opening balance and
 * twelve monthly debit and credit totals are parsed first. Only then is one booking per non-zero
 * amount appended to ListeBuchung, with failing rows handed to ErrorResult.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {
        /// <summary>
        /// Converts one customer balance list into bookings: per row an opening-balance booking and
        /// up to one debit and one credit booking per fiscal month. Rows for skipped or rejected
        /// accounts add no bookings, and rejected ones go to the note list instead.
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Stelle eine Liste mit den Inhalten der CSV-Datei zur Verfügung.
            List<string[]> CsvList = Faktoren.PrepareData(path, new string[]{";"}, encoding);
            // Counts every row including skipped ones, so the number handed to ErrorResult matches
            // the row's position in the file.
            int RecordIndex = 0;
            // Nimm eine ganze Zeile ins Auge.
            foreach (string[] line in CsvList)
            {
                // Saldo, Buchung and UK are created fresh per row so amounts and account data from
                // the previous row cannot leak into this one.
                Saldo Saldo = new Saldo();
                // Declared outside the try so the catch can call ErrorResult on it. Once bookings
                // have been written, it points at the last booking added, not at the object that
                // held the row's account data during resolution.
                Buchung Buchung = new Buchung();
                // Handed to Ermitteln_Konto_Eindeutig_Personenkonten together with the row's
                // Buchung during account resolution. Creating it fresh per row means the next
                // row's resolution never receives this row's object.
                Unterkonto UK = new Unterkonto();

                // Stays 0 for every booking this method writes; no row sets its own booking
                // circle.
                int buchungskreis = 0;
                // These three hold the resolved account data for the whole row, because Buchung is
                // replaced by a new object for each booking written below.
                string AltKonto = string.Empty;
                // KONTO is both the gate for writing any booking and the first part of every
                // document number the row produces. A row that never reaches the copy below has
                // already left through continue or ended in the catch.
                string KONTO = string.Empty;
                // Read from the row's Buchung after the resolution call rather than from the
                // call's return value. It is then copied unchanged into the opening booking and
                // every monthly booking.
                string UKONTO_KONTO = string.Empty;
                // Incremented before the try and before any continue, so the first row is reported
                // as 1. A skipped or rejected row still moves the counter on for the rows after
                // it.
                RecordIndex++;
                // Reused as the out target of every TryGetValue call; its value is only meaningful
                // right after a lookup that returned true.
                int FieldIndex = 0;

                // Any exception inside a row, such as a missing column or an amount that is not a
                // number, lands in the catch below, which decides whether to go on with the next
                // row or stop the import.
                try
                {

                    #region Kontonummern

                    // Nummernkreise
                    if (!thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Debitorennummer", out FieldIndex))
                    {
                        // Without a mapped customer number column no row can be assigned to an
                        // account, so every row is skipped and the method adds nothing.
                        continue;
                    }
                    else
                    {
                        // Sofern vorhanden.
                        Buchung.AltKonto = line[FieldIndex].Replace("\"", string.Empty);
                        // Normalises numeric account numbers, so "0010001" becomes "10001".
                        // Non-numeric numbers keep their text.
                        double kontoZahl;

                        // double.TryParse without explicit styles accepts leading and trailing
                        // white space, a sign and the current culture's thousands separators, so "
                        // 10001" is normalised to "10001". Text that fails to parse keeps its
                        // original form.
                        if (double.TryParse(Buchung.AltKonto, out kontoZahl))
                        {
                            // double.ToString uses the current culture and switches to exponent
                            // notation for very large values; a long account number can then come
                            // back as text like "1E+15".
                            Buchung.AltKonto = kontoZahl.ToString();
                        }

                        // Soll Konto übersprungen werden?
                        bool skipKonto = false;
                        // The second TryParse repeats the first check on the already normalised
                        // text so that SkipKonto_Check is always fed the integer form.
                        double dummy2;
                        // Manche Konten sind eventuell nicht numerisch.
                        if (double.TryParse(Buchung.AltKonto, out dummy2))
                        {
                            // Convert.ToInt64 rounds a decimal value to the nearest integer, so
                            // "10001.6" is checked as "10002". Values beyond the Int64 range throw
                            // and go to the catch.
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                        }
                        else
                        {
                            // Non-numeric account numbers are checked as plain text, because the
                            // skip list may also contain such numbers.
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                        }
                        // A skipped account produces neither bookings nor a note.
                        if (skipKonto)
                        {
                            // Leaves before any amount column is read. Bad amounts in a skipped
                            // row therefore raise no error and never reach the ErrorResult call.
                            continue;
                        }

                        // This call may set Buchung.Abgelehnt and fills UKONTO_KONTO, so the
                        // rejection check and the copies below must stay after it.
                        Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, UK).ToString();
                        // A rejected account is stored in the note list as its half-filled Buchung
                        // and gets no bookings.
                        if (Buchung.Abgelehnt)
                        {
                            // Abgelehnt - erzeuge Hinweise
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                            // Liste_Hinweis_Konten_Buchungen is reached through the type, so notes
                            // from all imports collect in one shared list.
                            continue;
                        }
                        // Copied only after the account passed the skip and rejection checks, so
                        // an empty KONTO later means the row never got this far.
                        AltKonto = Buchung.AltKonto;

                        // The offset-account comparison below still reads Buchung.KONTO, which
                        // holds the same text as KONTO at this point.
                        KONTO = Buchung.KONTO;
                        // Copied as it is, with no check for an empty value. Every booking of the
                        // row therefore carries exactly what resolution left in
                        // Buchung.UKONTO_KONTO.
                        UKONTO_KONTO = Buchung.UKONTO_KONTO;

                        // Rows whose new account is one of the three opening-balance offset
                        // accounts are dropped; otherwise the offset account would be booked
                        // against itself below.
                        if ((((Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()) ||
                            (Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())) ||
                        (Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())))
                        {
                            // Matches are by exact text of the ToString results. A dropped row
                            // leaves before any amount is parsed, so its amount columns cannot
                            // raise an error.
                            continue;
                        }
                    }
                    #endregion

                    #region Saldo

                    // A missing EB column leaves all opening-balance values at 0, so no opening
                    // booking is written.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("EB", out FieldIndex))
                    {
                        Saldo.EbSaldo = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                        // Splits the signed balance into a positive debit or credit amount: 250.00
                        // gives EbSoll 250.00, -250.00 gives EbHaben 250.00. Zero counts as debit.
                        if (Saldo.EbSaldo >= 0)
                        {
                            // An EB of exactly 0 lands here as EbSoll 0. Because the opening
                            // booking below tests EbSaldo, no opening booking is written for it.
                            Saldo.EbSoll = Saldo.EbSaldo;
                        }
                        else
                        {
                            // Multiplying by -1 turns -250.00 into the positive 250.00 kept in
                            // EbHaben.
                            Saldo.EbHaben = Saldo.EbSaldo * -1;
                        }
                    }

                    // Each monthly column is optional; a missing one leaves that month at 0 and
                    // writes no booking. Debit totals are kept with the sign they have in the
                    // file.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS01", out FieldIndex))
                        Saldo.Soll01 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    // Each month reads its own key. A key mapped to a column index beyond the
                    // row's length throws IndexOutOfRangeException, which lands in the catch just
                    // like a parse error.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS02", out FieldIndex))
                        Saldo.Soll02 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    // A debit total given as -30.00 is kept as -30.00 and later booked with that
                    // negative amount. Nothing here forces debit totals to be positive.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS03", out FieldIndex))
                        Saldo.Soll03 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS04", out FieldIndex))
                        Saldo.Soll04 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS05", out FieldIndex))
                        Saldo.Soll05 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    // A cell that parses to exactly zero, such as 0.00, leaves the month at 0, so
                    // no booking is written for it.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS06", out FieldIndex))
                        Saldo.Soll06 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS07", out FieldIndex))
                        Saldo.Soll07 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS08", out FieldIndex))
                        Saldo.Soll08 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS09", out FieldIndex))
                        Saldo.Soll09 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS10", out FieldIndex))
                        Saldo.Soll10 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS11", out FieldIndex))
                        Saldo.Soll11 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));
                    // MVZS12 closes the debit columns. The credit columns are read only after all
                    // twelve debit columns, so a bad debit value stops parsing before any credit
                    // value is read.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS12", out FieldIndex))
                        Saldo.Soll12 = Convert.ToDouble(line[FieldIndex].Replace("\"", ""));

                    // Credit totals are stored negated, so a file value of 80.00 is held as
                    // -80.00. The booking below negates again and writes 80.00.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH01", out FieldIndex))
                        Saldo.Haben01 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    // A file credit of -15.00 is stored here as 15.00. Negated again at booking
                    // time, it is written as -15.00, the same as in the file.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH02", out FieldIndex))
                        Saldo.Haben02 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH03", out FieldIndex))
                        Saldo.Haben03 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH04", out FieldIndex))
                        Saldo.Haben04 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH05", out FieldIndex))
                        Saldo.Haben05 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH06", out FieldIndex))
                        Saldo.Haben06 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH07", out FieldIndex))
                        Saldo.Haben07 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH08", out FieldIndex))
                        Saldo.Haben08 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH09", out FieldIndex))
                        Saldo.Haben09 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH10", out FieldIndex))
                        Saldo.Haben10 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH11", out FieldIndex))
                        Saldo.Haben11 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;
                    // After this last credit column, Saldo holds every amount the bookings below
                    // need. Nothing further is read from the line.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH12", out FieldIndex))
                        Saldo.Haben12 = Convert.ToDouble(line[FieldIndex].Replace("\"", "")) * -1;

                    #endregion

                    // KONTO is only empty when account resolution returned an empty value, so such
                    // rows get no bookings.
                    if (!string.IsNullOrEmpty(KONTO))
                    {
                        #region Monatsbuchungen

                        // The opening-balance booking uses key "7" and the signed EbSaldo; every
                        // monthly booking uses "4" and the clearing account.
                        if (Saldo.EbSaldo != 0)
                        {
                            // A new object per booking is needed because each one is added to the
                            // list by reference; reusing one object would overwrite earlier
                            // entries.
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            // MANDANT is taken from faktoren, not from the file, so the CSV has no
                            // say in which client the bookings belong to.
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "7";
                            // AltKonto is the normalised old number, e.g. "10001" for a file value
                            // "0010001". The range checks below parse it again as a long.
                            Buchung.AltKonto = AltKonto;
                            // KONTO is the same for every booking of the row. Only the amount,
                            // month-derived fields, key, counter account and text differ between
                            // them.
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            // Neues VIEW-Konto ebenfalls ermitteln.
                            long altKontoNummer;
                            // long.TryParse rejects text with a decimal part or an exponent. A
                            // normalised "10001.5" or "1E+15" therefore takes this branch and is
                            // booked against the debtor offset account, even though the earlier
                            // double checks accepted it.
                            if (!long.TryParse(Buchung.AltKonto, out altKontoNummer))
                            {
                                // Non-numeric account numbers of this debtor list are booked
                                // against the debtor offset account.
                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                // General-ledger range is checked first; debtor and creditor
                                // ranges are only tried for numbers above it.
                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren) &&
                        (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren))
                            {
                                // Worked example with assumed settings: Multiplikator_Sachkonten
                                // 1, Neu_Skr_Bis_Sachkonten 9999, Multiplikator_Personenkonten 10,
                                // and a debtor range of 100000 to 199999. Old number 10001 fails
                                // the first range because 10001 > 9999. Here it gives 100010,
                                // which lies inside the debtor range.
                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                // Anything outside the general-ledger and debtor ranges falls to
                                // the creditor offset account, including numbers above the debtor
                                // range.
                                Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }
                            // The signed balance is used, not EbSoll or EbHaben, so a credit
                            // balance is booked as a negative amount.
                            Buchung.BETRAG = Saldo.EbSaldo;
                            // The opening balance is dated in fiscal month 1, the same as the
                            // month-1 movements.
                            Buchung.WjMonat = 1;
                            // BuchungsMonat maps the fiscal month to a calendar date, so with a
                            // fiscal year that starts in July, month 1 lands in July.
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            // The date text is parsed back with the same current culture that
                            // wrote it, so calendar month and year stay consistent with the
                            // written date.
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            // Month and Year of the parsed date are stored as plain integer text,
                            // so calendar month seven is "7", not "07".
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // The document date is the booking date string itself, so both carry
                            // the same culture-dependent short date format.
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            // The document number is the new account plus fiscal month, e.g.
                            // "10001_1", so all bookings of one account and month, including the
                            // opening balance, share one number.
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            // Only the opening booking carries this text. The monthly bookings use
                            // a different fixed text, so the two kinds can be told apart besides
                            // their key.
                            Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            // Added right after being filled. Within a row, the opening booking
                            // therefore always precedes the monthly ones in ListeBuchung.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Monthly bookings follow the order EB, then Soll01, Haben01, Soll02 and
                        // so on; each non-zero amount makes one booking against the clearing
                        // account.
                        if (Saldo.Soll01 != 0)
                        {
                            // A new object is needed even though every field is set again below,
                            // because the previous object is already held by ListeBuchung.
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            // Unlike the opening booking, no range check runs here. A non-numeric
                            // or out-of-range AltKonto leads to the same clearing account as any
                            // other number.
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The debit total is booked with the sign it has in the file, so
                            // 500.00 becomes BETRAG 500.00.
                            Buchung.BETRAG = Saldo.Soll01;
                            // Month 1 is also the opening booking's month, so both bookings get
                            // the same date and document number.
                            Buchung.WjMonat = 1;
                            // Convert.ToInt32 turns the stored WjMonat into the int that
                            // BuchungsMonat takes. The returned date is formatted with the current
                            // culture's short date pattern.
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            // The calendar month comes from the parsed date, not from WjMonat. If
                            // BuchungsMonat(1) returns a date in October, this stores "10".
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            // The year likewise follows the date. If the dates returned for one
                            // fiscal year cross a year end, bookings of the same row carry two
                            // different calendar years.
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            // For a KONTO of "10001", this gives "10001_1".
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // Appended after the row's opening booking, if there is one, and
                            // before any credit booking of the same month.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // The test is on the negated stored value, and negation does not change
                        // whether a value is zero. A credit of 80.00, stored as -80.00, therefore
                        // still writes a booking.
                        if (Saldo.Haben01 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Negates the stored credit value again, so the booking amount has the
                            // same sign as the credit column in the file.
                            Buchung.BETRAG = Saldo.Haben01 * -1;
                            // Same fiscal month as the Soll01 booking, so the month's debit and
                            // credit share one date.
                            Buchung.WjMonat = 1;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            // Gives "10001_1" again for the example account, so BELEGNR alone does
                            // not tell the month's debit and credit bookings apart.
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // The credit booking follows the debit booking of the same month in
                            // ListeBuchung.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // A row with only MVZS02 set to 120.00 writes a single booking here, dated
                        // in fiscal month 2 with BELEGNR "10001_2", and nothing for month 1.
                        if (Saldo.Soll02 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Soll02;
                            // WjMonat 2 pairs with Soll02. The month number drives the date and
                            // the document number, so both values change together when a block is
                            // edited.
                            Buchung.WjMonat = 2;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben02 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A file credit of 45.00 is stored as -45.00 and written here as
                            // 45.00.
                            Buchung.BETRAG = Saldo.Haben02 * -1;
                            Buchung.WjMonat = 2;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll03 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Soll03;
                            // BuchungsMonat(3) supplies the date for the third fiscal month. The
                            // calendar month and year stored next follow from that date alone.
                            Buchung.WjMonat = 3;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            // For the example account this gives "10001_3", shared with a credit
                            // booking of month 3 if one is written.
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben03 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Haben03 * -1;
                            Buchung.WjMonat = 3;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // From here on, the blocks repeat the same pattern. Only the Saldo field
                        // read, the sign handling and the WjMonat value change from one block to
                        // the next.
                        if (Saldo.Soll04 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A debit total of 0.01 still writes a booking, because the test is
                            // for exact zero only.
                            Buchung.BETRAG = Saldo.Soll04;
                            Buchung.WjMonat = 4;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben04 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The same double negation as in the earlier credit blocks: a stored
                            // -60.00 is written as 60.00.
                            Buchung.BETRAG = Saldo.Haben04 * -1;
                            Buchung.WjMonat = 4;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll05 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Amounts stay doubles from parsing to booking, and no rounding is
                            // applied at any point in this method.
                            Buchung.BETRAG = Saldo.Soll05;
                            Buchung.WjMonat = 5;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben05 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Sign handling for month 5 follows the other credit blocks, so the
                            // booking matches the sign of MVZH05 in the file.
                            Buchung.BETRAG = Saldo.Haben05 * -1;
                            Buchung.WjMonat = 5;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll06 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Soll06;
                            // The calendar month of this booking comes from BuchungsMonat(6), not
                            // from the number 6 itself.
                            Buchung.WjMonat = 6;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben06 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Haben06 * -1;
                            Buchung.WjMonat = 6;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            // BELEGNR "10001_6" for the example account.
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        // Each block runs only for a non-zero amount, so a row with all twelve
                        // months filled on both sides adds up to 25 bookings, the opening booking
                        // included.
                        if (Saldo.Soll07 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Soll07;
                            Buchung.WjMonat = 7;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben07 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Credit bookings keep the file's sign, so a credit reversal given as
                            // -20.00 is written as -20.00.
                            Buchung.BETRAG = Saldo.Haben07 * -1;
                            Buchung.WjMonat = 7;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll08 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The debit total for month 8 is taken as read, including any negative
                            // value from the file.
                            Buchung.BETRAG = Saldo.Soll08;
                            Buchung.WjMonat = 8;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben08 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The stored negated credit is turned back to the file's sign before
                            // booking.
                            Buchung.BETRAG = Saldo.Haben08 * -1;
                            Buchung.WjMonat = 8;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll09 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Month 9 uses the same clearing account as every other monthly
                            // booking of the row.
                            Buchung.BETRAG = Saldo.Soll09;
                            Buchung.WjMonat = 9;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben09 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The month 9 credit is written with the sign of MVZH09 in the file.
                            Buchung.BETRAG = Saldo.Haben09 * -1;
                            Buchung.WjMonat = 9;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll10 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Soll10;
                            // Two-digit months give document numbers such as "10001_10". Sorting
                            // BELEGNR as text therefore puts month 10 before month 2.
                            Buchung.WjMonat = 10;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben10 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The credit for month 10 is negated back, so a file value of 70.00 is
                            // booked as 70.00.
                            Buchung.BETRAG = Saldo.Haben10 * -1;
                            Buchung.WjMonat = 10;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll11 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // For the example account, BELEGNR becomes "10001_11".
                            Buchung.BETRAG = Saldo.Soll11;
                            Buchung.WjMonat = 11;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben11 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The month 11 credit follows the same double negation as all other
                            // credit blocks.
                            Buchung.BETRAG = Saldo.Haben11 * -1;
                            Buchung.WjMonat = 11;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Soll12 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchung.BETRAG = Saldo.Soll12;
                            // WjMonat 12 is the last fiscal month booked. BuchungsMonat(12)
                            // supplies its date.
                            Buchung.WjMonat = 12;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        if (Saldo.Haben12 != 0)
                        {
                            Buchung = new Buchung();
                            UK = new Unterkonto();
                            Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchung.BUCHUNGSKREIS = buchungskreis;
                            Buchung.BUCHUNGSSL = "4";
                            Buchung.AltKonto = AltKonto;
                            Buchung.KONTO = KONTO;
                            Buchung.UKONTO_KONTO = UKONTO_KONTO;
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The last credit of the fiscal year is written with the sign it has
                            // in the file.
                            Buchung.BETRAG = Saldo.Haben12 * -1;
                            Buchung.WjMonat = 12;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // This is the last booking a row can add. Once it is added, the loop
                            // moves straight to the next line, with RecordIndex counting it on
                            // entry.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }

                        #endregion
                    }
                }
                catch (System.Exception ex)
                {
                    // ErrorResult decides per failing row: "OK" skips the row and carries on, any
                    // other result ends the whole import. Bookings already added for the failing
                    // row stay in the list.
                    if (Buchung.ErrorResult(ex, RecordIndex).ToString() == "OK")
                    {
                        // Bookings from rows before the error remain in ListeBuchung in both
                        // cases.
                        continue;
                    }
                    else
                    {
                        // Leaves without clearing CsvList, so the clean-up below only runs after
                        // all rows were processed.
                        return;
                    }
                }
            }

            // Frees the parsed rows once every row has been turned into bookings.
            CsvList.Clear();
        }
    }
}
