/*
 * Reads a semicolon-separated trial balance and appends postings to the import's ListeBuchung, one
 * row at a time. Before any amount is read, each row passes through the posting-area lookup and
 * redirect, the normalisation of the account number, the archive check on kontenrahmen_Alt and the
 * account mapping in Buchung.Ermitteln_Konto. A row dropped at any of these steps adds nothing.
 * The opening balance then goes against a counter account chosen by scaled range tests on
 * faktoren, and each nonzero monthly debit or credit goes against the clearing account. When a row
 * fails, Buchung.ErrorResult decides whether the next row is read or the whole method stops.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.XPath;

using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;


#endregion

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    #region Class Torderel
    /// <summary>
    /// Klasse für die Schnittstelle Torderel
    /// </summary>
    public partial class Torderel : IThirdPartyProvider
    {
        /// <summary>
        /// Turns each trial-balance row into postings in thirdPartyProvidersImport.ListeBuchung.
        /// Each row gives one opening-balance posting (key "7") against a debtor, creditor or
        /// general-ledger counter account. It also gives up to 24 monthly carry-forward postings
        /// (key "4") against the clearing account. Column positions come from Dict_Saldenliste,
        /// kontenrahmen_Alt decides which old accounts are skipped, and faktoren supplies mapping,
        /// ranges and dates.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
         
           // Each row comes back split at ";" using the class's encoding. Every row, including any
           // header line, goes through the same parsing.
           List<string[]> allLines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
        
            // index counts every row read, including skipped ones. The number passed to
            // ErrorResult is therefore the 1-based row position in allLines.
            int index = 0;
            // Each row is handled on its own. Every continue below drops only the current row, and
            // the next row starts again with fresh local state.
            foreach (string[] headers in allLines)
            {

                #region var

                index += 1;
                // One Saldo per row holds the parsed opening sides and the monthly values. Each
                // value is stored here before its zero test and its amount are taken from it.
                Saldo saldo = new Saldo();
                // Handed to Ermitteln_Konto during mapping; the later assignments give each
                // posting a fresh instance as well.
                Unterkonto unterkonto = new Unterkonto();
                // Used first for the account mapping. It is also the instance whose ErrorResult
                // runs if the row fails before any posting has been created.
                Buchung buchung = new Buchung();
                // i takes the column position of each looked-up key in turn. It is read only
                // inside the branch where TryGetValue found the key.
                int i = 0;
                // Every posting of this row carries this value. It is resolved once, at the top of
                // the row, and the redirect is already applied.
                int buchungskreis = 0;

                // These are reset for every row, so a value from the previous row cannot reach the
                // postings of this one.
                string sKonto = String.Empty;
                string sKonto_Text = String.Empty;

                string sGegenkonto = String.Empty;
                string sGegenkonto_Text = String.Empty;

                #endregion

                // TryCatch
                try
                {
                    #region int buchungskreis = 0;

                    // BereichsId is optional. Without that column, or with a value that is not an
                    // integer, the posting area stays 0.
                    if(thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BereichsId", out i))
                    {
                        // Int32.TryParse with its default style accepts surrounding blanks and a
                        // sign, so a cell holding " 3 " still gives area 3.
                        int result;
                        // Cells may be wrapped in double quotes, which are stripped before parsing
                        // here and for every cell below. A row shorter than the column index
                        // throws IndexOutOfRangeException and is handled in the catch block.
                        if (Int32.TryParse(headers[i].Replace("\"", string.Empty), out result))
                        {
                                // The redirect is keyed by the integer's text, so a cell "03" is
                                // looked up as "3". If the table maps "3" to 5, every posting of
                                // this row gets area 5.
                                buchungskreis = result;
                                // in die Datei btr.xml, Feld "Torderel_BereichsID" sind Buchungskreise nicht mehrdeutig vorhanden.
                                if (Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(buchungskreis.ToString()))
                                {
                                    // The redirect is applied once, and the target area is not
                                    // looked up again.
                                    buchungskreis = Buchungskreis.Dict_Buchungskreise_Umleitung[buchungskreis.ToString()];
                                }
                        }
                    }
                    #endregion 

                    #region buchung.AltKonto = headers[i].Replace("\"", string.Empty);

                    // Without a Ktonr column in Dict_Saldenliste every row is skipped, so the
                    // import yields no postings.
                    if(thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Ktonr", out i))
                    {
                        // Quotes are stripped before anything else, so a cell "\"001200\"" arrives
                        // here as 001200. This text drives the skip check, the mapping and the
                        // counter-account choice.
                        buchung.AltKonto = headers[i].Replace("\"", string.Empty);
                        #region double dblBuchung;
                        // Only used to rewrite AltKonto; the parsed number itself is not kept.
                        double dblBuchung;
                        // The account number is normalised through double, so "001200" becomes
                        // "1200". The skip check, the mapping and the counter-account ranges then
                        // all see one spelling. Text that is not a number stays as read.
                        if (Double.TryParse(buchung.AltKonto, out dblBuchung))
                        {
                            // Double.TryParse also tolerates leading and trailing blanks, so "
                            // 1200" is rewritten as "1200" without them.
                            buchung.AltKonto = dblBuchung.ToString();
                        }
                        #endregion

                        #region skip-Archivkonten aus versteckung aus Kontenrahmentabelle
                        // Stays false unless SkipKonto_Check says otherwise, so an account unknown
                        // to the check is imported.
                        bool skipKonto = false;


                        double dblResult;
                        // After the rewrite above, any account that parsed as a number parses
                        // again here. The two checks therefore agree on which branch an account
                        // takes.
                        if (Double.TryParse(buchung.AltKonto, out dblResult))
                        {
                            // A numeric account number is checked in its whole-number form. A
                            // fractional value makes Convert.ToInt64 throw and goes to the catch
                            // block. Non-numeric text is checked as read.
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }

                        else
                        {
                            // Text such as a lettered account code reaches the check exactly as
                            // read, with only the quotes removed.
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Archived accounts of the old chart are dropped before any mapping or
                        // posting.
                        if (skipKonto == true)
                        {
                            // A skipped archive account adds no posting and does not reach
                            // ErrorResult. The row simply vanishes from the import.
                            continue;

                        }

                        #endregion

                        // Mapping runs only after the skip check, so archived accounts never reach
                        // the rejection list.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        #region wenn KontenUmschlüsselung fehlt, next Datensätze importiren
                        // An account that Ermitteln_Konto flags through Abgelehnt is listed for
                        // the user note. The whole row is then dropped: opening balance and all
                        // twelve months.
                        if (buchung.Abgelehnt)
                        {
                            // Liste_Hinweis_Konten_Buchungen is reached through the type, so it is
                            // static. It collects rejected accounts from every call, not only from
                            // this import.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);

                            // The rejected Buchung goes only into the hint list and never into
                            // ListeBuchung, so no opening or monthly amount of that account is
                            // imported.
                            continue;
                        }
                        #endregion
                        // The mapped values are kept here because buchung is replaced by a new
                        // instance for every posting below, and each posting copies them back.
                        // sGegenkonto_Text holds UKONTO_KONTO and goes back into UKONTO_KONTO, not
                        // into GEGENKONTO.
                        sKonto = buchung.AltKonto;
                        // sKonto_Text holds the mapped account. It becomes KONTO in every posting
                        // of this row and also the stem of each voucher number.
                        sKonto_Text = buchung.KONTO;
                        // Whatever Ermitteln_Konto left in UKONTO_KONTO is carried unchanged into
                        // every posting of the row.
                        sGegenkonto_Text = buchung.UKONTO_KONTO;

                        #region Sonderkonten aus KONTENUM überspringen
                        // These three are the counter accounts given to opening balances below. A
                        // row mapped onto one of them yields no postings at all, neither opening
                        // nor monthly.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // This is a plain string comparison, so it matches only when the
                            // mapped account prints exactly like the factor. For example, if
                            // Neu_Skr_Sv_Sach is 9000, an account mapped to "9000" drops its row.
                            continue;
                        }
                        #endregion
                    }
                    else
                    {
                        // Whether the Ktonr column exists does not depend on the row, so this
                        // branch is taken for every row alike.
                        continue;
                    }


                   
                    #endregion

                    #region EB_S EB_H

                    // Each opening side is optional. A missing column leaves that side as the
                    // fresh Saldo holds it.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S", out i))
                    {
                        saldo.EbSoll = Convert.ToDouble(headers[i].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_H", out i))
                    {
                        // Under a German culture the cell "250,50" reads as 250.5; the decimal
                        // separator follows the machine's settings, not the file.
                        saldo.EbHaben = Convert.ToDouble(headers[i].Replace("\"", ""));
                    }
                   

                    // Debit minus credit, cut to cents. 1000.00 − 250.50 gives 749.50, and 200.00
                    // − 500.00 gives −300.00, a credit balance. The rounding also removes binary
                    // leftovers: 100.10 − 100.00 is 0.09999999999999432 as a double and becomes
                    // 0.1.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                    // An account whose opening sides cancel out gets no opening posting. The
                    // monthly values below are compared with zero unrounded.
                    if (saldo.EbSaldo != 0)
                    {
                        // The Buchung used for mapping is not reused; the opening posting gets
                        // only the values copied from it.
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        // The client number comes from faktoren, so all postings of the import
                        // share it.
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // The opening posting uses the same area as the row's monthly postings.
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        // "7" marks the opening balance here; the monthly carry-forwards below use
                        // "4".
                        buchung.BUCHUNGSSL = "7";
                        // The old account goes back in normalised form, so the range tests below
                        // see "1200" and not "001200".
                        buchung.AltKonto = sKonto;
                        buchung.KONTO = sKonto_Text;
                        // UKONTO_KONTO is copied from the mapping, while GEGENKONTO is chosen just
                        // below from the account ranges.
                        buchung.UKONTO_KONTO = sGegenkonto_Text;

                        #region GEgenkonto aus Kontenummer berechnen
                        // The counter account is chosen from the old account number, not the
                        // mapped one, scaled by the factors. The general-ledger test comes first,
                        // so a number that falls into both ranges counts as general ledger.
                        // Everything outside the debtor range, below it as well as above, falls to
                        // creditors. With a multiplier of 10 and a general-ledger bound of 99999,
                        // old account 1200 gives 12000 and takes Neu_Skr_Sv_Sach. A non-numeric
                        // AltKonto that passed the skip check and the mapping makes
                        // Convert.ToInt64 throw here, which lands in the catch block.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // General-ledger balances are posted against the general-ledger
                            // counter account.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }

                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // With both multipliers at 1, a general-ledger bound of 9999 and a
                            // debtor range of 10000 to 69999, old account 10500 fails the first
                            // test and passes this one. It is posted against Neu_Skr_Sv_Deb.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }

                        else
                        {
                            // Under the same settings, old account 70001 fails both tests and
                            // lands here. So would a number that lies above the general-ledger
                            // bound but below the debtor range.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        #endregion

                        // The sign carries the side: positive for a debit balance, negative for a
                        // credit balance.
                        buchung.BETRAG = saldo.EbSaldo;
                        // The opening posting is dated in the first fiscal month, the same date
                        // that the month-1 carry-forwards get.
                        buchung.WjMonat = 1;
                        // The date string is built and parsed back with the current culture.
                        // Calendar month and year therefore come from whatever date BuchungsMonat
                        // returns for fiscal month 1, not from WjMonat itself.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        // The short date string is parsed twice, once for the month and once for
                        // the year. Both parses use the culture that produced the string, so they
                        // read back the date BuchungsMonat gave.
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // Voucher date and posting date are the same text for every posting this
                        // method creates.
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // The voucher number is the mapped account plus the fiscal month, e.g.
                        // "12000_1". The opening posting and both month-1 carry-forwards of one
                        // account share it.
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        // The text sets the opening posting apart from the monthly ones, which all
                        // carry "Monatsvortrag aus Saldenliste".
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        // This is added before any monthly posting of the row. ListeBuchung
                        // therefore holds, per row, the opening posting first, then month 1 debit,
                        // month 1 credit, month 2 debit and so on.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    #endregion

                    #region Monatsvorträge

                    #region monatsvortrag 01
                    // Months 01 to 12 each repeat this pair of blocks. A nonzero debit value is
                    // posted as a positive amount and a nonzero credit value as a negative one.
                    // Both go against Neu_Skr_VerrechnungsKonto and are dated by BuchungsMonat of
                    // that fiscal month. A missing column skips that side; an empty cell throws
                    // and ends the row, keeping the postings already added.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_01_S", out i))
                    {

                        saldo.Soll01 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        // The test is exact. A cell "0,00" yields nothing, while a value of 0.004
                        // still produces a posting of 0.004.
                        if (saldo.Soll01 != 0)
                        {
                            // A fresh Buchung per posting keeps the entries already in
                            // ListeBuchung apart from this one.
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            // Unlike the opening posting, no range test runs here. Debtor,
                            // creditor and general-ledger accounts all go against the one clearing
                            // account.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The debit value is copied as read, so a negative cell such as -80
                            // stays -80 in the posting.
                            buchung.BETRAG = saldo.Soll01;
                            // Fiscal month 1 goes through the same BuchungsMonat call as the
                            // opening posting, so both get the same date.
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // Once added, this posting stays in the list even if a later cell of
                            // the same row throws.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    // The credit side is read even when the debit side posted. A row with MVZ_01_S
                    // 100 and MVZ_01_H 40 gives two postings, +100 and −40, and never one net
                    // posting of 60.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_01_H", out i))
                    {
                        // An empty credit cell throws here, possibly after a month-1 debit posting
                        // has already been added.
                        saldo.Haben01 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben01 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Credit amounts are negated, so MVZ_01_H = 250.00 is posted as
                            // −250.00.
                            buchung.BETRAG = saldo.Haben01 * -1;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // This completes month 1; the credit entry shares its voucher number
                            // with the debit entry of the same month.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    #endregion 
                    #region monatsvortrag 02

                    // Same as month 01 with WjMonat 2. Only the column keys, the Saldo fields and
                    // the month differ, as in the months that follow.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_02_S", out i))
                    {
                        // Without an MVZ_02_S column, TryGetValue returns false and the debit side
                        // of month 2 is skipped without any error.
                        saldo.Soll02 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll02;
                            // BuchungsMonat(2) decides the date. If it falls in another calendar
                            // year than month 1, KaldenderJahrJahr differs between those postings.
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // For mapped account 12000 this gives "12000_2", which the debit and
                            // the credit posting of month 2 share.
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_02_H", out i))
                    {
                        // Parsed the same way as the debit cell, with quotes removed and the
                        // current culture applied.
                        saldo.Haben02 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Negation applies to every credit value, so a credit cell of -30
                            // becomes a posting of +30.
                            buchung.BETRAG = saldo.Haben02 * -1;
                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // Month-2 postings follow those of month 1 in the list, because the
                            // months are read in order within the row.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    #endregion 
                    #region monatsvortrag 03

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_03_S", out i))
                    {
                        // Like every monthly cell, a blank cell throws. With MVZ_03_S blank, the
                        // postings of months 1 and 2 stay, and months 3 to 12 of this row are
                        // lost.
                        saldo.Soll03 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll03;
                            // The month number here decides both the BuchungsMonat date and the
                            // voucher suffix "_3".
                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_03_H", out i))
                    {
                        // The credit value is kept on saldo before its zero test, just as the
                        // debit value is.
                        saldo.Haben03 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Under a German culture, MVZ_03_H = "1.234,56" is posted as −1234.56.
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
                    }
                    #endregion 
                    #region monatsvortrag 04

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_04_S", out i))
                    {
                        // Quotes are removed before parsing, so "\"75,00\"" and 75,00 read the
                        // same.
                        saldo.Soll04 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            // This is the area resolved at the top of the row, with the redirect
                            // included; it does not change between months.
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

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
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_04_H", out i))
                    {
                        // A missing MVZ_04_H column skips only the credit side of month 4, and the
                        // debit side is unaffected.
                        saldo.Haben04 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A credit of 500 in month 4 is posted as −500 against the clearing
                            // account.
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
                    }
                    #endregion 
                    #region monatsvortrag 05

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_05_S", out i))
                    {
                        // Month 5 follows the same pattern, with the same culture-dependent
                        // parsing as all the other months.
                        saldo.Soll05 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll05;
                            // BuchungsMonat(5) supplies the date, so the calendar month stored
                            // below comes from that call and not from the number 5 itself.
                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // For mapped account 12000 the voucher number is "12000_5".
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_05_H", out i))
                    {
                        // An exception here leaves the month-5 debit posting, if any, in the list;
                        // ErrorResult then gets the same row number.
                        saldo.Haben05 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The credit of month 5 is negated like every other credit amount.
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
                    }
                    #endregion 
                    #region monatsvortrag 06

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_06_S", out i))
                    {
                        // Each month reads its own column pair; no value from an earlier month is
                        // reused.
                        saldo.Soll06 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            // All postings of a row carry the same MANDANT, BUCHUNGSKREIS, KONTO
                            // and UKONTO_KONTO. Only the amount, month, date and voucher number
                            // vary.
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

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
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_06_H", out i))
                    {
                        // The credit value of month 6 is read after its debit, keeping the list
                        // order debit before credit.
                        saldo.Haben06 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A credit of 12,5 under a German culture becomes −12.5.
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
                    }
                    #endregion 
                    #region monatsvortrag 07

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_07_S", out i))
                    {
                        // Parsing begins the second half of the fiscal year in the same way as the
                        // first half.
                        saldo.Soll07 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll07;
                            // If BuchungsMonat maps fiscal month 7 to a January date,
                            // KaldenderJahrMonat reads "1" while WjMonat stays 7.
                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_07_H", out i))
                    {
                        // Each credit cell is parsed independently of the debit cell, so a blank
                        // credit cell throws even after a valid debit.
                        saldo.Haben07 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // The sign flip turns a credit of 99.99 into −99.99, with no rounding
                            // on the way.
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
                    }
                    #endregion 
                    #region monatsvortrag 08

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_08_S", out i))
                    {
                        // As with every monthly cell, the value is not rounded to cents before it
                        // is posted.
                        saldo.Soll08 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll08;
                            // The month number feeds BuchungsMonat and the voucher suffix alike,
                            // so both always agree.
                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_08_H", out i))
                    {
                        // If this cell throws, the row's postings for months 1 to 7 and the
                        // month-8 debit remain in ListeBuchung.
                        saldo.Haben08 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Month 8 credits are negated before they are posted against the
                            // clearing account.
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
                    }

                    #endregion 
                    #region monatsvortrag 09

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_09_S", out i))
                    {
                        // Month 9 uses the same column lookup; Dict_Saldenliste decides which file
                        // column supplies it.
                        saldo.Soll09 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll09;
                            // The posting date for fiscal month 9 comes from BuchungsMonat(9).
                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_09_H", out i))
                    {
                        // The credit value is read after the debit, as in every month.
                        saldo.Haben09 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A credit of 10 becomes −10; a credit cell of 0 never reaches this
                            // line.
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
                    }
                    #endregion 
                    #region monatsvortrag 10

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_10_S", out i))
                    {
                        // Month 10 is the first month with a two-digit voucher suffix.
                        saldo.Soll10 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll10;
                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // Voucher numbers are not zero-padded, so "12000_10" sorts before
                            // "12000_2" when compared as text.
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_10_H", out i))
                    {
                        // The credit of month 10 goes through the same quote stripping and culture
                        // parsing.
                        saldo.Haben10 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Negated like every other credit value.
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
                    }

                    #endregion 
                    #region monatsvortrag 11

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_11_S", out i))
                    {
                        // Month 11 has the same optional columns; without them the month produces
                        // nothing and raises no error.
                        saldo.Soll11 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll11;
                            // BuchungsMonat(11) decides the date, and with it the calendar month
                            // and year stored for this posting.
                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_11_H", out i))
                    {
                        // An empty cell here ends the row after month 10 and the month-11 debit
                        // have already been posted.
                        saldo.Haben11 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // A credit of 3.000,00 under a German culture becomes −3000.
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
                    }

                    #endregion 
                    #region monatsvortrag 12

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_12_S", out i))
                    {
                        // Month 12 is the last pair of columns the row reads.
                        saldo.Soll12 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Soll12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BETRAG = saldo.Soll12;
                            // Fiscal month 12 may lie in a later calendar year than fiscal month
                            // 1, depending on BuchungsMonat, and KaldenderJahrJahr records
                            // whichever year comes back.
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

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_12_H", out i))
                    {
                        // Once this value is parsed without error, the row has read every column
                        // it uses.
                        saldo.Haben12 = Convert.ToDouble(headers[i].Replace("\"", ""));
                        if (saldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = sKonto;
                            buchung.KONTO = sKonto_Text;
                            buchung.UKONTO_KONTO = sGegenkonto_Text;

                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Negated like every other credit value.
                            buchung.BETRAG = saldo.Haben12 * -1;
                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            // This is the last possible posting of the row. A row yields at most
                            // 25 postings: 1 opening, 12 debit and 12 credit. It reaches 25 only
                            // when every value is nonzero and the opening sides do not cancel.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    #endregion 

                    #endregion 
                }

                catch (Exception ex)
                {


                    #region TryCatch

                    // buchung is whichever instance the row last assigned. Before any posting this
                    // is the mapping instance; afterwards it is the latest posting, which may
                    // already sit in ListeBuchung. Only the exact text "OK" lets the loop go on,
                    // and any other result ends the method.
                    if (buchung.ErrorResult(ex, index).ToString() == "OK")
                    {
                        // The next row starts with a fresh Saldo, Buchung and area. Nothing of the
                        // failed row carries over except the postings it had already added.
                        continue;
                    }

                    else
                    {
                        // Returning here skips allLines.Clear(). Every posting from earlier rows
                        // stays in ListeBuchung.
                        return;
                    }

                    #endregion
               
                }  // Catch
            }  //   foreach (string[] headers in allLines)
            // The parsed rows are cleared only when the loop ran to the end without an error
            // result stopping it.
            allLines.Clear();
        }


        #endregion

    }
}
