/*
 * Turns each row of a semicolon-separated general-ledger balance list into postings for the
 * import. The old account number in a row is normalised and checked against the skip list of the
 * old chart of accounts. It is then mapped to a new account, and the row stops there if it is
 * skipped, rejected or mapped onto an opening-balance offset account. For the remaining rows, the
 * opening balance and up to twelve monthly debit and credit turnovers are read at the column
 * positions given in Dict_Saldenliste_Sachkonten. Each nonzero amount becomes one posting in
 * ListeBuchung, dated through faktoren.BuchungsMonat. A row that fails goes to the error dialog on
 * its own, and the answer there decides whether the loop continues.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {

        #region Saldenliste_Sachkonten
            
        /// <summary>
        /// Builds postings from one semicolon-separated balance-list file and appends them to
        /// thirdPartyProvidersImport.ListeBuchung. Rows are handled one at a time; a row that
        /// throws is reported through ErrorResult, and the whole import stops unless the user
        /// answers OK.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // daten einlesen und in List<String[]> schreiben
            List<String[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // A 1-based row counter, passed to the error dialog so the failing row can be
            // identified.
            int iRecordNumber = 0;

            // Rows are processed in file order and postings are appended in that same order.
            // Within one row the opening balance comes first, followed by month 1 debit, month 1
            // credit, month 2 debit and so on, ending with the month 12 credit.
            foreach (string[] ArrayBuchung in data)
            {
                // A fresh Saldo for each row means no amount carries over from the previous row. A
                // column missing from the map leaves its field at the value a new Saldo starts
                // with.
                Saldo Saldo = new Saldo();

                // This first Buchung carries only the account mapping for the row and is never
                // added to ListeBuchung; on rejection it goes to the notice list instead.
                // ErrorResult is also called on this object if the row fails before any posting is
                // built.
                Buchung Buchung = new Buchung();

                // Passed to Ermitteln_Konto_Eindeutig_Sachkonten together with faktoren and the
                // old chart of accounts when the new account is determined.
                Unterkonto Unterkonto = new Unterkonto();

                // Nothing in this method changes this value, so every posting built here gets
                // BUCHUNGSKREIS 0.
                int iBuchungskreis = 0;
                // These three stay empty on every path that skips or rejects the row and are
                // filled only after the mapping succeeds. A non-empty sKonto is what later lets
                // postings be built.
                string sAltKonto = string.Empty;
                string sKonto = string.Empty;
                string sUkontoKonto = string.Empty;

                // Incremented before any check, so skipped and rejected rows still count. The
                // third row of data is record 3 even if the first two were skipped.
                iRecordNumber++;
                // Pos is the out target of every TryGetValue below. It holds the column index of
                // the key found most recently and is read only on the line right after each
                // lookup.
                int Pos = 0;

                // Everything from reading the account to adding the last posting runs inside this
                // try. A bad cell in any column, a row shorter than a mapped column index, or a
                // failure in the date or account helpers therefore lands in the catch below for
                // this row only.
                try
                {

                    #region Kontonummer

                    // A row is used only if the column map contains "Sachkontonummer". Without it,
                    // every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Sachkontonummer", out Pos))
                    {
                        // Quotes are stripped, and a numeric account is normalised through double
                        // so that leading zeros disappear. Example: "00420" becomes 420. This
                        // keeps the lookups below consistent with how accounts are stored in the
                        // old chart of accounts.
                        Buchung.AltKonto = ArrayBuchung[Pos].Replace("\"", string.Empty);
                        // Parsing uses the current culture, so under a German culture the text
                        // 1.234,56 reads as 1234.56. A value with a fractional part keeps it when
                        // turned back into text.
                        double iKonto;
                        // When the text is not a number, for example an account containing
                        // letters, AltKonto keeps the quote-stripped text unchanged.
                        if (double.TryParse(Buchung.AltKonto, out iKonto))
                        {
                            // The normalised text replaces the file text. Every posting of this
                            // row therefore carries the normalised form in AltKonto, not the cell
                            // as written.
                            Buchung.AltKonto = iKonto.ToString();
                        }
                        
                        
                        // SkipKonto_Check decides for each old account whether the row is left
                        // out. A true result drops the row before any mapping takes place.
                        Boolean SkipKonto = false;
                        double Gesamtwert;
                        if (double.TryParse(Buchung.AltKonto, out Gesamtwert))
                        {
                            // The skip check is given an integer string, so that a value such as
                            // 420.0 or a number written with an exponent is looked up as 420.
                            // Non-numeric account numbers are checked as they stand.
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                        }
                        else
                        {
                            // Account numbers that contain letters reach the skip list as the
                            // quote-stripped text from the file.
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                        }

                        if (SkipKonto == true)
                        {
                            // A skipped account produces neither a posting nor a notice entry;
                            // only the record counter has moved on.
                            continue;
                        }
                        

                        // Mapping to the new account can mark the posting as rejected. A rejected
                        // account is collected in the shared notice list and produces no postings.
                        Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, Unterkonto).ToString();

                        // The rejection flag is read straight after the mapping, from the same
                        // Buchung the mapping call ran on.
                        if (Buchung.Abgelehnt == true)
                        {
                            // Liste_Hinweis_Konten_Buchungen is reached through the type name, so
                            // it is a static list and not part of thirdPartyProvidersImport.
                            // Entries from every call of this method land in that same list.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                            // The rejected row ends here and its balance columns are never read. A
                            // malformed number in a balance column of a rejected row therefore
                            // raises no error.
                            continue;
                        }

                        // These values are captured here because Buchung is replaced by a fresh
                        // object for every posting below. The new objects copy the account fields
                        // from these locals.
                        sAltKonto = Buchung.AltKonto;
                        // KONTO holds the mapped account as a string, and the offset-account test
                        // below compares it with the ToString form of each faktoren value.
                        sKonto = Buchung.KONTO;
                        // UKONTO_KONTO is copied as the mapping call left it on Buchung, so every
                        // posting of this row receives the same value.
                        sUkontoKonto = Buchung.UKONTO_KONTO;

                        // Accounts that map onto one of the three opening-balance offset accounts
                        // (Sv_Deb, Sv_Kred, Sv_Sach) are skipped entirely. Any balance on them
                        // would otherwise be posted against itself by the opening-balance posting
                        // below.
                        if (Buchung.KONTO != faktoren.Neu_Skr_Sv_Deb.ToString() && Buchung.KONTO != faktoren.Neu_Skr_Sv_Kred.ToString() && Buchung.KONTO != faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            #region Saldenfelder

                            // Each balance column is optional. A missing key leaves that field at
                            // its default, so no posting is created for it. A value that is
                            // present but not a number throws, and the row goes to the error
                            // handler.
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("EB", out Pos))
                            {
                                // The opening balance is split by sign: zero or positive goes to
                                // EbSoll, negative goes to EbHaben as a positive amount. Example:
                                // -500 gives EbHaben 500. The opening-balance posting itself still
                                // uses the signed EbSaldo.
                                Saldo.EbSaldo = (Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")));
                                // A zero balance also takes this branch and gives EbSoll 0. The
                                // opening-balance posting is still left out for zero, because that
                                // check tests EbSaldo.
                                if (Saldo.EbSaldo >= 0)
                                {
                                    Saldo.EbSoll = Saldo.EbSaldo;

                                }
                                else
                                {
                                    // Multiplying by -1 turns -500 into 500, and EbSoll keeps the
                                    // value a new Saldo starts with.
                                    Saldo.EbHaben = Saldo.EbSaldo * -1;

                                }
                            }


                            // MVZS01 fills Soll01, which later becomes the debit posting for
                            // fiscal month 1. The other MVZS keys follow the same numbering up to
                            // 12, and the sign is kept as read.
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS01", out Pos))
                            {
                                Saldo.Soll01 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS02", out Pos))
                            {
                                // A debit value is kept as it appears in the file: -80 stays -80
                                // and is later posted as BETRAG -80. A negative debit turnover is
                                // not moved to the credit side.
                                Saldo.Soll02 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                           

                            // Each month column is looked up on its own, so a file may supply only
                            // some months. A month that has no mapped column produces no debit
                            // posting.
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS03", out Pos))
                            {
                                Saldo.Soll03 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            // The order in which the columns are read does not matter, because
                            // each lookup overwrites Pos before the next read.
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS04", out Pos))
                            {
                                Saldo.Soll04 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS05", out Pos))
                            {
                                Saldo.Soll05 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS06", out Pos))
                            {
                                Saldo.Soll06 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS07", out Pos))
                            {
                                Saldo.Soll07 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                           

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS08", out Pos))
                            {
                                Saldo.Soll08 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS09", out Pos))
                            {
                                Saldo.Soll09 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS10", out Pos))
                            {
                                Saldo.Soll10 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS11", out Pos))
                            {
                                Saldo.Soll11 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS12", out Pos))
                            {
                                Saldo.Soll12 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", ""));


                            }
                            
                            // Haben
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH01", out Pos))
                            {
                                // Credit turnovers are stored with their sign flipped, and the
                                // sign is flipped back when the posting is built. A file value of
                                // 250 is stored as -250 and posted as BETRAG 250.
                                Saldo.Haben01 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            // For month 2, a file value of -40 is stored as 40 and posted as
                            // BETRAG -40. The sign in the file is therefore the sign that ends up
                            // in the posting.
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH02", out Pos))
                            {
                                Saldo.Haben02 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            // The credit columns pair with the debit columns by month number. A
                            // file can map one side of a month without the other.
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH03", out Pos))
                            {
                                Saldo.Haben03 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH04", out Pos))
                            {
                                Saldo.Haben04 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH05", out Pos))
                            {
                                Saldo.Haben05 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH06", out Pos))
                            {
                                Saldo.Haben06 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH07", out Pos))
                            {
                                Saldo.Haben07 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH08", out Pos))
                            {
                                Saldo.Haben08 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH09", out Pos))
                            {
                                Saldo.Haben09 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH10", out Pos))
                            {
                                Saldo.Haben10 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            
                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH11", out Pos))
                            {
                                Saldo.Haben11 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            

                            if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH12", out Pos))
                            {
                                // This is the last balance column read. After it the row's Saldo
                                // is complete and no further cells of the row are used.
                                Saldo.Haben12 = Convert.ToDouble(ArrayBuchung[Pos].Replace("\"", "")) * -1;


                            }
                            #endregion
                        }
                        else
                        {
                            // Rows mapped to Neu_Skr_Sv_Deb, Neu_Skr_Sv_Kred or Neu_Skr_Sv_Sach
                            // end here, after the skip and mapping steps but before any balance is
                            // read.
                            continue;

                        }
                    }
                    else
                    {
                        // Without a Sachkontonummer entry in the map this branch is taken for
                        // every row. The whole file then yields no postings, while iRecordNumber
                        // still counts each row.
                        continue;
                    }

                    #endregion


                    // Only rows that were mapped to a new account reach this point. Each nonzero
                    // amount becomes its own posting; amounts equal to zero produce nothing.
                    if (string.IsNullOrEmpty(sKonto) == false)
                    {

                        #region Buchungen
                        #region EB Buchung
                        // Only an exact zero is left out. An opening balance of 0.001 still
                        // produces a posting.
                        if (Saldo.EbSaldo != 0)
                        {
                           
                                // From here on Buchung refers to the new posting. A failure later
                                // in this row reports through ErrorResult on the latest posting
                                // object, not on the mapping object.
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                // MANDANT comes from Mandant_Nummer_Neu in faktoren; no column of
                                // the row is used for it.
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                // Key "7" marks the opening-balance posting; the monthly
                                // carry-forward postings below use "4".
                                Buchung.BUCHUNGSSL = "7";


                                // The three values saved after mapping are copied in, so this
                                // posting repeats the row's old account, new account and
                                // UKONTO_KONTO.
                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                // The offsetting account for the opening balance comes from the
                                // old account number's range. First it is scaled by
                                // Multiplikator_Sachkonten and checked against the upper bound for
                                // general-ledger accounts; Convert.ToInt64 throws here if AltKonto
                                // is not numeric, and the row is then routed to the error handler.
                                // Example: old account 1200 with multiplier 10 gives 12000, which
                                // counts as general ledger when Neu_Skr_Bis_Sachkonten is at least
                                // 12000.
                                if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    // This general-ledger test runs first. A number that passes it
                                    // is offset against Neu_Skr_Sv_Sach, whatever the
                                    // person-account multiplier would give.
                                    Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();

                                }
                                else if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // This uses Multiplikator_Personenkonten, not the
                                    // general-ledger multiplier. With multiplier 1 and a debtor
                                    // range of 10000 to 69999, old account 12345 stays 12345 and
                                    // is offset against Neu_Skr_Sv_Deb, provided the first test
                                    // failed.
                                    Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();


                                }
                                else
                                {
                                    // A number that is neither general ledger nor inside the
                                    // debtor range ends here. That includes numbers below the
                                    // debtor range and numbers above its upper bound, so
                                    // Neu_Skr_Sv_Kred catches all other cases.
                                    Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();


                                }

                            // The signed opening balance is posted, so -500 gives BETRAG -500
                            // against the chosen offset account. EbSoll and EbHaben play no part
                            // in the posting.
                            Buchung.BETRAG = Saldo.EbSaldo;
                            // The opening balance is always dated in fiscal month 1. The calendar
                            // month and year are read back from the formatted date, so the string
                            // produced by ToShortDateString must parse under the same culture.
                            Buchung.WjMonat = 1;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            // Month and year are stored as strings without leading zeros; a March
                            // date, for example, gives KaldenderJahrMonat "3".
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // The document date is the same string as the posting date; no date
                            // from the file is used.
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            // The document number is the new account followed by the fiscal month,
                            // for example 1200_1. The opening-balance posting and both month-1
                            // postings of an account therefore share this number.
                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            // This text is fixed. The monthly postings use a different fixed text,
                            // which together with BUCHUNGSSL tells the two kinds apart.
                            Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";




                            // This posting is added as soon as it is complete. If the row fails in
                            // a later month, it stays in the list.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }
                        #endregion
                        

                        #region Monatsbuchungen 01-12

                        // Month 1 debit. Its date comes from BuchungsMonat(1), the same call the
                        // opening balance uses, so both postings land on the same day.
                        if (Saldo.Soll01 != 0d)
                        {
                          
                                // Each posting block starts from a new Buchung, so no field set
                                // for the previous posting carries over.
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                // Monthly debit and credit turnovers are all posted against the
                                // single clearing account Neu_Skr_VerrechnungsKonto.
                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            // The debit turnover is posted with the sign it had in the file: 300
                            // gives BETRAG 300 and -300 gives BETRAG -300.
                            Buchung.BETRAG = Saldo.Soll01;
                            // WjMonat is set before the date and BELEGNR are derived, because both
                            // read it. Changing the month here moves the date and the document
                            // number together.
                            Buchung.WjMonat = 1;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            // Appended as soon as it is complete. The credit posting for the same
                            // month, if there is one, follows directly after it.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // The test uses the sign-flipped value, which equals zero exactly when the
                        // file value was zero (0 times -1 compares equal to 0). The flip therefore
                        // does not change which credit postings are created.
                        if (Saldo.Haben01 != 0d)
                        {
                          
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            // This undoes the sign flip applied when Haben01 was read, so the
                            // credit posting carries the value exactly as it appeared in the file.
                            Buchung.BETRAG = Saldo.Haben01 * -1;
                            Buchung.WjMonat = 1;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 2 debit: with KONTO 1200 and Soll02 750, this adds BETRAG 750,
                        // WjMonat 2, the date from BuchungsMonat(2) and BELEGNR 1200_2.
                        if (Saldo.Soll02 != 0d)
                        {
                          
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll02;
                            Buchung.WjMonat = 2;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            // Month and year come from the same date string as BUCHUNGSDATUMTAG,
                            // so all three fields of this posting name one date.
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 2 credit: a file value of 120 is held as -120 in Haben02, so the
                        // test passes and the posting carries BETRAG 120 with BELEGNR 1200_2 for
                        // KONTO 1200.
                        if (Saldo.Haben02 != 0d)
                        {
                          
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben02 * -1;
                            Buchung.WjMonat = 2;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 3 debit. No month depends on another month having postings, so a
                        // row with values only for month 3 yields just those postings, plus the
                        // opening balance if that is nonzero.
                        if (Saldo.Soll03 != 0d)
                        {
                          
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll03;
                            Buchung.WjMonat = 3;
                            // If the short date from BuchungsMonat(3) does not parse back under
                            // the current culture, DateTime.Parse throws on the next line and the
                            // rest of the row goes to the error handler.
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 3 credit. It uses the same flip-back as every credit block, so the
                        // posted amount equals the file cell.
                        if (Saldo.Haben03 != 0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben03 * -1;
                            Buchung.WjMonat = 3;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            // With both month 3 postings present, the row has now added up to
                            // seven postings: the opening balance plus a debit and a credit for
                            // each of months 1 to 3.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }


                        // Month 4 debit. Unlike the opening balance, every monthly posting uses
                        // the clearing account as GEGENKONTO, whatever range the old account falls
                        // in.
                        if (Saldo.Soll04 != 0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll04;
                            Buchung.WjMonat = 4;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                        }


                        // Month 4 credit. A credit cell of 0 leaves Haben04 comparing equal to
                        // zero, so no posting is added.
                        if (Saldo.Haben04 != 0d)
                        {
                          
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben04 * -1;
                            Buchung.WjMonat = 4;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);




                        }

                        // Month 5 debit, dated through BuchungsMonat(5). Which calendar month that
                        // gives depends on how faktoren maps fiscal months, and KaldenderJahrMonat
                        // records the result.
                        if (Saldo.Soll05 != 0d)
                        {
                           
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll05;
                            Buchung.WjMonat = 5;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 5 credit; BELEGNR becomes KONTO followed by _5, for example
                        // 4400_5.
                        if (Saldo.Haben05 != 0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben05 * -1;
                            Buchung.WjMonat = 5;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            // If the row fails after this point, the postings already added for
                            // earlier months remain in ListeBuchung even though the row's later
                            // months are missing.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);


                        }

                        // Month 6 debit. GEGENKONTO is built from faktoren again for each posting,
                        // and every monthly block reads the same Neu_Skr_VerrechnungsKonto.
                        if (Saldo.Soll06 != 0d)
                        {
                           
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll06;
                            Buchung.WjMonat = 6;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);


                        }

                        // Month 6 credit. BETRAG is the negation of Haben06, so a Haben06 of -15.5
                        // gives 15.5.
                        if (Saldo.Haben06 != 0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben06 * -1;
                            Buchung.WjMonat = 6;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 7 debit. BELEGNR takes the fiscal month 7, while
                        // KaldenderJahrMonat takes the calendar month of the returned date. The
                        // two match only if BuchungsMonat maps month 7 into July.
                        if (Saldo.Soll07 != 0d)
                        {
                           
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll07;
                            Buchung.WjMonat = 7;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 7 credit: a file value of 60 becomes Haben07 -60 and is posted as
                        // BETRAG 60 under WjMonat 7.
                        if (Saldo.Haben07 !=0d )
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben07 * -1;
                            Buchung.WjMonat = 7;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);


                        }
                        // Month 8 debit. Like every posting in this method, its BELEGDATUM equals
                        // its BUCHUNGSDATUMTAG.
                        if (Saldo.Soll08 != 0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll08;
                            Buchung.WjMonat = 8;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 8 credit. When the month 8 debit is also present, both share
                        // BELEGNR KONTO_8 and the same date and differ only in the Saldo field
                        // they read.
                        if (Saldo.Haben08 != 0d)
                        {
                           
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben08 * -1;
                            Buchung.WjMonat = 8;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }
                        // Month 9 debit. The test is an exact comparison with 0, so even an amount
                        // such as 1e-9 counts as nonzero and produces a posting.
                        if (Saldo.Soll09 !=0d )
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll09;
                            Buchung.WjMonat = 9;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);


                        }

                        // Month 9 credit. Its only inputs are the value read from MVZH09, the
                        // saved account values and faktoren.
                        if (Saldo.Haben09 !=0d )
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben09 * -1;
                            Buchung.WjMonat = 9;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 10 debit. WjMonat is written without padding, so for KONTO 1200
                        // the BELEGNR is 1200_10.
                        if (Saldo.Soll10 !=0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll10;
                            Buchung.WjMonat = 10;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);


                        }

                        // Month 10 credit. KONTO, GEGENKONTO and BUCHUNGSTEXT are the same for
                        // every monthly posting of the row, so the months differ only in amount,
                        // date and BELEGNR.
                        if (Saldo.Haben10 !=0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben10 * -1;
                            Buchung.WjMonat = 10;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);


                        }
                        // Month 11 debit: a Soll11 of 2000 for KONTO 1200 yields BETRAG 2000 with
                        // BELEGNR 1200_11.
                        if (Saldo.Soll11 !=0d )
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll11;
                            Buchung.WjMonat = 11;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 11 credit: a file value of 35 becomes Haben11 -35 and is posted as
                        // BETRAG 35.
                        if (Saldo.Haben11 !=0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben11 * -1;
                            Buchung.WjMonat = 11;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }

                        // Month 12 debit, the last fiscal month read from the file. No posting is
                        // built beyond month 12.
                        if (Saldo.Soll12 !=0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Soll12;
                            Buchung.WjMonat = 12;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }
                        // Month 12 credit, the last block. A row with every amount nonzero
                        // therefore yields twenty-five postings: one opening balance and twelve
                        // monthly pairs.
                        if (Saldo.Haben12 != 0d)
                        {
                            
                                Buchung = new Buchung();


                                Unterkonto = new Unterkonto();
                                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                Buchung.BUCHUNGSKREIS = iBuchungskreis;
                                Buchung.BUCHUNGSSL = "4";


                                Buchung.AltKonto = sAltKonto;
                                Buchung.KONTO = sKonto;
                                Buchung.UKONTO_KONTO = sUkontoKonto;

                                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();


                            Buchung.BETRAG = Saldo.Haben12 * -1;
                            Buchung.WjMonat = 12;
                            Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;


                            Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                            Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";




                            // This is the last Add for the row. After it the try block ends and
                            // the loop moves on to the next row, which starts with a fresh Saldo,
                            // Buchung and Unterkonto.
                            thirdPartyProvidersImport.ListeBuchung.Add(Buchung);



                        }
                        #endregion
                        #endregion
                    }


                }
                catch (Exception ex)
                {
                    // Any answer other than OK cancels the rest of the import. Postings already
                    // added to ListeBuchung stay in the list.
                    if (Buchung.ErrorResult(ex, iRecordNumber).ToString() != "OK")
                    {
                        // Returning leaves every later row unprocessed. The method returns void,
                        // so it gives its caller no other sign that the import was cut short.
                        return;
                    }
                }

                
            }


           // Releases the parsed rows once every row has been handled. This line is not reached
           // when the user cancels in the error dialog.
           data.Clear();
        }
        #endregion
    }
}
