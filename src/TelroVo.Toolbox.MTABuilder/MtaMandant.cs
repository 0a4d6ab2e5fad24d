/*
 * Writes one Mandant block into the MTA output through BuildMtaBuchung and, below it, the period
 * blocks that MtaFibBuchung builds from bookings, open items or balances, with one GetMtaMandant
 * overload for each source. Each overload first fixes some header fields, then walks the
 * fiscal-year periods and writes the [Mandant] header once before the first period it outputs. It
 * finishes by passing "[END]" to BeendeMtaDatei. The local flag Neu records whether the header is
 * still missing in the current output and is handed to BeendeMtaDatei and AusgabeStammSachkonten.
 * GetBuchungszeitraum and getMonthsBetweenDates turn the fiscal-year bounds WjBegin and WjEnde
 * into calendar months.
 */
using System;
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Daten;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaMandant
    {
        public string plManNr = "";     // Mandantennummer
        public string pbyDefaultWaehrung = "";  // Standard-Währungstyp
        public string psKontenrahmen = "";      // Name des im Mandanten verwendeten Kontenrahmens
        public string pbBuchungskreis = "";     // Buchungskreisabgrenzung für Bilanzen aktivieren
        public string pbEBKumuliert = "";       // Saldenübergabe kumuliert mit EB
        public string pbMitFremdKonten = "";    // Fremdkonten basierte Saldenübergabe
        public string pbDevisenBuchhaltung = "";    // Devisenbuchhaltung ausführen
        public string pbBelegDatumPruefung = "";    // Belegdatumprüfung ausführen
        public string pbyZustand = "";
        public string pbVorsteuerAufteilung = "";

        /// <summary>
        /// Fiscal-year bounds are kept as strings from the Mandant. GetMtaMandant parses them with
        /// Convert.ToDateTime, so they must be in a format the current culture accepts, and
        /// MtaStammSachkonten reads the year out of WjBegin by character position.
        /// </summary>
        private string WjBegin = "";
        private string WjEnde = "";
        
        /// <summary>
        /// Only the number and the fiscal-year bounds come from the Mandant; every other header
        /// field stays empty until a GetMtaMandant overload sets it.
        /// </summary>
        public MtaMandant(Mandant _Mandant)
        {
            plManNr = _Mandant.MandNr;
            WjBegin = _Mandant.WjVon;
            WjEnde = _Mandant.WjBis;
        }

        /// <summary>
        /// The header tag and its field lines go out in a single SchreibeMtaDatei call. No [END] is
        /// written here, because the block stays open for the period blocks that follow.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung, int Einzug = 0)
        {
            string Erg = "";
            Erg += Static.AusgabeZeile(plManNr, "plManNr", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbyDefaultWaehrung, "pbyDefaultWaehrung", Einzug, true, true);
            Erg += Static.AusgabeZeile(psKontenrahmen, "psKontenrahmen", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbBuchungskreis , "pbBuchungskreis", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbEBKumuliert ,   "pbEBKumuliert", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbMitFremdKonten, "pbMitFremdKonten", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbDevisenBuchhaltung,  "pbDevisenBuchhaltung", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbBelegDatumPruefung, "pbBelegDatumPruefung", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbyZustand, "pbyZustand", Einzug, true, true);
            Erg += Static.AusgabeZeile(pbVorsteuerAufteilung, "pbVorsteuerAufteilung", Einzug, true, true);

            if (Erg.Length > 0) buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[Mandant]" + Erg);
        }

        /// <summary>
        /// Booking overload: emits one MtaFibBuchung block for each fiscal month that has bookings
        /// with that WjMonat, then one block for all bookings with WjMonat above 12, and writes the
        /// master accounts once. With Monatsweise, each block is ended through BeendeMtaDatei with
        /// the suffix "_T" plus the two-digit period, and a new Fibu output is started afterwards.
        /// </summary>
        public bool GetMtaMandant(BuildMtaBuchung buildMtaBuchung, List<Buchung> ListeBuchungen, List<Sachkonto> ListeSachkonten, int DokSBA, int Einzug, bool Monatsweise)
        {
            bool Neu = true;
            // True means no master accounts are left to write. It starts true for an empty
            // ListeSachkonten and becomes true after the first AusgabeStammSachkonten call, so the
            // accounts are written at most once.
            bool AusgabeStammkonten = ListeSachkonten.Count > 0 ? false : true;
            string ZusatzMonatlich = "";

            pbyDefaultWaehrung = "1";

            pbBuchungskreis = "False";
            // A booking counts only if BkUmleitung.iErsetzeBK maps its BUCHUNGSKREIS to a value
            // above 0; one such booking is enough to set "True".
            if (ListeBuchungen.FindAll(x => buildMtaBuchung.BkUmleitung.iErsetzeBK(x.BUCHUNGSKREIS) > 0).Count > 0)
            {
                pbBuchungskreis = "True";
            }

            DateTime wjbeginn = Convert.ToDateTime(WjBegin);
            DateTime wjende = Convert.ToDateTime(WjEnde);

            // Covers every month of the fiscal year: for 01.01.2023 to 31.12.2023,
            // getMonthsBetweenDates returns 11, so wjmonat runs from 1 to 12.
            for (int wjmonat = 1; wjmonat <= getMonthsBetweenDates(Convert.ToDateTime(WjBegin), Convert.ToDateTime(WjEnde)) + 1; wjmonat++)
            {
                DateTime buchzeitraum = GetBuchungszeitraum(wjbeginn, wjende, wjmonat);
                MtaFibBuchung mtaFibBuchung = new MtaFibBuchung();
                List<Buchung> BuchungenMonatsweise = ListeBuchungen.FindAll(x => x.WjMonat == wjmonat);

                // A fiscal month without bookings produces no output at all, not even the header.
                if (BuchungenMonatsweise.Count > 0)
                {
                    if (Neu)
                    {
                        SchreibeMtaObjekt(buildMtaBuchung, Einzug);
                        Neu = false;
                    }

                    // Period blocks are indented two steps deeper than the Mandant header.
                    mtaFibBuchung.sGetMtaFibBuchung(buildMtaBuchung, BuchungenMonatsweise, ListeSachkonten, buchzeitraum, DokSBA, Einzug + 2);
                    if (Monatsweise)
                    {
                        // For wjmonat 3 the suffix is "_T03".
                        ZusatzMonatlich = "_T" + wjmonat.ToString("D2");
                        // The first monthly output receives the master accounts, and in monthly
                        // mode AusgabeStammSachkonten also ends that output itself. Later months
                        // are ended directly with BeendeMtaDatei.
                        if (!AusgabeStammkonten)
                            AusgabeStammkonten = AusgabeStammSachkonten(buildMtaBuchung, ListeSachkonten, Einzug, Neu, Monatsweise, ZusatzMonatlich);
                        else 
                            buildMtaBuchung.BeendeMtaDatei("[END]", Neu, ZusatzMonatlich);
                        ZusatzMonatlich = "";
                        if (mtaFibBuchung != null)
                        {
                            mtaFibBuchung = null;
                            buildMtaBuchung.StarteMtaDatei(BuildMTA.DatenArt.Fibu);
                        }
                        // Resetting Neu makes the next month with bookings write the [Mandant]
                        // header again, after StarteMtaDatei has begun the next Fibu output.
                        Neu = true;
                    }
                }
            }

            // All bookings with WjMonat above 12 are gathered into one extra block, dated in the
            // last fiscal month and, in monthly mode, given the suffix "_T13".
            List<Buchung> BuchungenNachJahresende = ListeBuchungen.FindAll(x => x.WjMonat > 12);
            if (BuchungenNachJahresende.Count > 0)
            {
                if (Neu)
                {
                    SchreibeMtaObjekt(buildMtaBuchung, Einzug);
                    Neu = false;
                }
                // getMonthsBetweenDates + 1 is the last fiscal month. For a fiscal year from 1
                // July 2023 to 30 June 2024 that is 11 + 1 = 12, which GetBuchungszeitraum turns
                // into 1 June 2024.
                DateTime buchzeitraum = GetBuchungszeitraum(wjbeginn, wjende, getMonthsBetweenDates(wjbeginn, wjende) + 1);
                MtaFibBuchung mtaFibBuchung = new MtaFibBuchung();
                mtaFibBuchung.sGetMtaFibBuchung(buildMtaBuchung, BuchungenNachJahresende, ListeSachkonten, buchzeitraum, DokSBA, Einzug + 2);
                if (Monatsweise)
                {
                    ZusatzMonatlich = "_T13";
                    if (!AusgabeStammkonten)
                        AusgabeStammkonten = AusgabeStammSachkonten(buildMtaBuchung, ListeSachkonten, Einzug, Neu, Monatsweise, ZusatzMonatlich);
                    else 
                        buildMtaBuchung.BeendeMtaDatei("[END]", Neu, ZusatzMonatlich);
                    ZusatzMonatlich = "";
                    if (mtaFibBuchung != null)
                    {
                        mtaFibBuchung = null;
                        buildMtaBuchung.StarteMtaDatei(BuildMTA.DatenArt.Fibu);
                    }
                    Neu = true;
                }

            }

            // In single-file mode the master accounts are written here, after all period blocks.
            // In monthly mode this call only happens if no earlier month took them. If Neu is
            // still true, AusgabeStammSachkonten writes the [Mandant] header itself.
            if (!AusgabeStammkonten)
                AusgabeStammkonten = AusgabeStammSachkonten(buildMtaBuchung, ListeSachkonten, Einzug, Neu, Monatsweise, ZusatzMonatlich);

            // The result of this last BeendeMtaDatei call is the return value; ZusatzMonatlich has
            // been reset to "" by this point.
            return buildMtaBuchung.BeendeMtaDatei("[END]", Neu, ZusatzMonatlich);
        }

        /// <summary>
        /// Writes the master accounts when ListeSachkonten has entries. MandantLeer means the
        /// current output has no [Mandant] header yet, so one is written first. In monthly mode the
        /// current output is also ended, using the given suffix.
        /// </summary>
        private bool AusgabeStammSachkonten(BuildMtaBuchung buildMtaBuchung, List<Sachkonto> ListeSachkonten, int Einzug, bool MandantLeer, bool Monatsweise, string ZusatzMonatlich)
        {
            if (ListeSachkonten.Count > 0)
            {
                try
                {
                    if (MandantLeer) SchreibeMtaObjekt(buildMtaBuchung, Einzug);
                    MtaStammSachkonten mtaStammSachkonten = new MtaStammSachkonten();
                    mtaStammSachkonten.GetMtaStammkonten(buildMtaBuchung, ListeSachkonten, WjBegin, Einzug + 2);
                    if (Monatsweise) buildMtaBuchung.BeendeMtaDatei("[END]", MandantLeer, ZusatzMonatlich);
                }
                catch (System.Exception ex)
                {
                    // An exception while writing the accounts is shown in a message box and is not
                    // rethrown, so the caller carries on.
                    System.Windows.Forms.MessageBox.Show(ex.Message);
                }

            }
            // Returns true in every case, including an empty list or a caught exception; the
            // caller stores this to mark the accounts as handled.
            return true;
        }


        /// <summary>
        /// Open-item overload: for each fiscal month, gathers the items whose BELEGDATUM falls in
        /// that calendar month within the fiscal year and hands them, together with the period
        /// index, to sGetMtaOpBuchung. The [Mandant] header comes before the first non-empty month.
        /// This overload has no monthly split.
        /// </summary>
        public bool GetMtaMandant(BuildMtaBuchung buildMtaBuchung, List<OffenerPosten> ListeOpBuchungen, int Einzug)
        {
            bool Neu = true;

            pbyDefaultWaehrung = "1";

            DateTime wjbeginn = Convert.ToDateTime(WjBegin);
            DateTime wjende = Convert.ToDateTime(WjEnde);
            List<OffenerPosten> ListeBuchungenMonatsweise = new List<OffenerPosten>();

            for (int i = 1; i <= getMonthsBetweenDates(Convert.ToDateTime(WjBegin), Convert.ToDateTime(WjEnde)) + 1; i++)
            {
                DateTime buchzeitraum = GetBuchungszeitraum(wjbeginn, wjende, i);
                // The same list is reused for every period, so it is emptied first.
                ListeBuchungenMonatsweise.Clear();
                if (i == 1)
                {
                    // Items dated before the fiscal-year start are added to the first period only,
                    // ahead of that month's own items.
                    ListeBuchungenMonatsweise.AddRange(ListeOpBuchungen.FindAll(x => DateTime.Compare(Convert.ToDateTime(x.BELEGDATUM), wjbeginn) < 0));
                }
                    
                // Matching uses the month number only, bounded by wjbeginn and wjende. With a
                // fiscal year from 1 July 2023 to 30 June 2024, period 1 (1 July 2023) takes items
                // dated in July 2023, and items after wjende fall into no period.
                ListeBuchungenMonatsweise.AddRange(ListeOpBuchungen.FindAll(x => Convert.ToDateTime(x.BELEGDATUM).Month == buchzeitraum.Month
                    && DateTime.Compare(Convert.ToDateTime(x.BELEGDATUM), wjbeginn) >= 0 && !(DateTime.Compare(Convert.ToDateTime(x.BELEGDATUM), wjende) > 0)));
                if (ListeBuchungenMonatsweise.Count > 0 )
                {
                    if (Neu)
                    {
                        SchreibeMtaObjekt(buildMtaBuchung, Einzug);
                        Neu = false;
                    }

                    MtaFibBuchung mtaFibBuchung = new MtaFibBuchung();

                    mtaFibBuchung.sGetMtaOpBuchung(buildMtaBuchung, ListeBuchungenMonatsweise, i, buchzeitraum, Einzug + 2);
                }

            }

            return buildMtaBuchung.BeendeMtaDatei("[END]", Neu, "");
        }

        /// <summary>
        /// Balance overload: as long as any of ListSaldoDebitoren, ListSaldoKreditoren and
        /// ListSaldoSachkonten has entries, writes the 16 periods 0 to 15. Within each period the
        /// three lists are always written in that order.
        /// </summary>
        public bool GetMtaMandant(BuildMtaBuchung buildMtaBuchung, List<Saldo> ListSaldoDebitoren, List<Saldo> ListSaldoKreditoren, List<Saldo> ListSaldoSachkonten, int Einzug)
        {
            bool Neu = true;

            // These three header fields are fixed to "False"; pbBuchungskreis may still turn
            // "True" below.
            pbEBKumuliert = "False";
            pbDevisenBuchhaltung = "False";
            pbBuchungskreis = "False";
            // A single balance in any of the three lists whose BuKr is mapped above 0 by
            // iErsetzeBK sets pbBuchungskreis to "True".
            if (ListSaldoDebitoren.FindAll(x => buildMtaBuchung.BkUmleitung.iErsetzeBK(x.BuKr) > 0).Count + ListSaldoKreditoren.FindAll(x => buildMtaBuchung.BkUmleitung.iErsetzeBK(x.BuKr) > 0).Count + ListSaldoSachkonten.FindAll(x => buildMtaBuchung.BkUmleitung.iErsetzeBK(x.BuKr) > 0).Count > 0)
            {
                pbBuchungskreis = "True";
            }

            DateTime wjbeginn = Convert.ToDateTime(WjBegin);
            DateTime wjende = Convert.ToDateTime(WjEnde);

            // If all three lists are empty, neither the header nor any period is written, and only
            // BeendeMtaDatei runs, with Neu still true.
            if (ListSaldoDebitoren.Count + ListSaldoKreditoren.Count + ListSaldoSachkonten.Count > 0)
            {
                for (int i = 0; i <= 15; i++)
                {
                    // Period dates: i = 0 and i = 1 both give fiscal month 1, i = 2 to 12 give
                    // month i, and i = 13 to 15 are clamped to month 12.
                    DateTime buchzeitraum = GetBuchungszeitraum(wjbeginn, wjende, (i == 0 ? 1 : (i > 12 ? 12 : i)));
                    if (Neu)
                    {
                        // Neu is true only on the first pass (i = 0), so the header always comes
                        // before period 0.
                        SchreibeMtaObjekt(buildMtaBuchung, Einzug);
                        Neu = false;
                    }
                    // The constructor flag is true only for period 1 and for periods 13 to 15.
                    MtaFibBuchung mtaFibBuchung = new MtaFibBuchung(i == 1 || i > 12 ? true : false);
                    // ListSaldoDebitoren uses TagTyp.Start for period 1 and periods 12 to 15, and
                    // Mitte for periods 0 and 2 to 11. The test here is >= 12, while the
                    // constructor flag uses > 12.
                    mtaFibBuchung.sGetMtaVzBuchung(buildMtaBuchung, ListSaldoDebitoren, i, buchzeitraum, i == 1 || i >= 12 ? MtaFibBuchung.TagTyp.Start : MtaFibBuchung.TagTyp.Mitte, Einzug + 2);
                    // ListSaldoKreditoren always uses TagTyp.Mitte.
                    mtaFibBuchung.sGetMtaVzBuchung(buildMtaBuchung, ListSaldoKreditoren, i, buchzeitraum, MtaFibBuchung.TagTyp.Mitte , Einzug + 2);
                    // & binds tighter than ||, so this reads as i == 0 || (i >= 12 && i < 15).
                    // Periods 0 and 12 to 14 give Start, and every other period, including 15,
                    // gives End.
                    mtaFibBuchung.sGetMtaVzBuchung(buildMtaBuchung, ListSaldoSachkonten, i, buchzeitraum, i == 0 || i >= 12 & i < 15 ? MtaFibBuchung.TagTyp.Start : MtaFibBuchung.TagTyp.End, Einzug + 2);
                }
            }

            return buildMtaBuchung.BeendeMtaDatei("[END]", Neu, "");
        }

        /// <summary>
        /// Turns a 1-based fiscal month into the first day of its calendar month; only the month of
        /// wjbeginn matters, not its day. For a January start, fiscal month n is calendar month n
        /// of the start year. Otherwise the month is shifted by the start month and wraps into
        /// wjende's year: a fiscal year starting October 2023 gives 4 + 10 - 1 = 13 for wjmonat 4,
        /// which wraps to 1 January 2024. The resulting month must lie between 1 and 12, or the
        /// DateTime constructor throws.
        /// </summary>
        private DateTime GetBuchungszeitraum(DateTime wjbeginn, DateTime wjende, int wjmonat)
        {
            int buchmonat = wjmonat;
            int buchjahr = wjbeginn.Year; 

            if(wjbeginn.Month > 1)
            {
                buchmonat = wjmonat + wjbeginn.Month - 1;
                if (buchmonat > 12)
                {
                    buchmonat -= 12;
                    buchjahr = wjende.Year;
                }
            }
            return new DateTime(buchjahr, buchmonat, 1);
        }

        /// <summary>
        /// Counts the whole months between two dates given in either order by stepping the earlier
        /// date forward with AddMonths while the next step does not pass the later date. Dates less
        /// than a month apart give 0.
        /// </summary>
        static int getMonthsBetweenDates(DateTime Date1, DateTime Date2)
        {
            var orderedDates = new List<DateTime> { Date1, Date2 };
            orderedDates.Sort(DateTime.Compare);
            int monthsBetweenDates = 0;

            // AddMonths keeps the day where it can and otherwise clamps it to the month's last
            // day: 31 January plus one month becomes 28 or 29 February.
            while (orderedDates[0].AddMonths(monthsBetweenDates + 1).CompareTo(orderedDates[1]) <= 0)
            {
                monthsBetweenDates++;
            }

            return monthsBetweenDates;
        }
    }
}
