/*
 * Holds one booking record with its accounts, amounts, dates and export fields, and converts its
 * old account numbers into the new chart of accounts by widening them with factors taken from a
 * Faktoren object. The Ermitteln_* methods pass AltKonto or AltGegenkonto through the old chart's
 * converter, split off a sub-account through Unterkonto, then multiply the number by the
 * general-ledger or the personal-account factor, or set Abgelehnt when no number results. Other
 * methods classify accounts as D, K or S by scaled number ranges and map carry-forward counter
 * accounts. They also clamp document and booking dates into the fiscal year from Wj_Beginn to
 * Wj_Ende, copy or move receipt files into an export folder, and show a blocking error dialog. The
 * only state is the record's own properties plus the Faktoren settings passed into each call.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Common.Parameter;

public class Buchung
{
    /// <summary>
    /// Shared by all instances; only the parameterless constructor increments it, so copies made
    /// with Buchung(Buchung) are not counted.
    /// </summary>
    private static int buCount;

    /// <summary>
    /// Set to true by the Ermitteln_* methods when the converted account text does not parse as a
    /// number; nothing in this class resets it, and the copy constructor does not carry it over.
    /// </summary>
    public bool Abgelehnt { get; set; }

    public int BUCHUNGSKREIS { get; set; }

    /// <summary>
    /// Account number as read from the old data; the Ermitteln_Konto methods convert it into KONTO,
    /// and ErrorResult shows it next to the converted value.
    /// </summary>
    public string AltKonto { get; set; }

    /// <summary>
    /// Holds the converted account as text; the widening methods overwrite it with the multiplied
    /// number, and KontoTyp parses it back with Convert.ToInt64, so it must be numeric by then.
    /// </summary>
    public string KONTO { get; set; }

    /// <summary>
    /// Filled from unterkonto.UKTO_KONTONR only when the converted account contains a sub-account
    /// separator.
    /// </summary>
    public string UKONTO_KONTO { get; set; }

    /// <summary>
    /// Old counter-account number; ErrorResult shows this value under the label "Gegenkonto", not
    /// the converted GEGENKONTO.
    /// </summary>
    public string AltGegenkonto { get; set; }

    public string GEGENKONTO { get; set; }

    public string UKONTO_GKONTO { get; set; }

    public string BELEGDATUM { get; set; }

    /// <summary>
    /// Recomputed through faktoren.ErmittelnWirtschaftJahresMonat whenever a date check clamps the
    /// booking day to a fiscal-year boundary.
    /// </summary>
    public int WjMonat { get; set; }

    public double BETRAG { get; set; }

    public string BUCHSTEUERSL { get; set; }

    public string MOSSEULAND_ISO { get; set; }

    public string OPSTEUERSL { get; set; }

    public string BELEGNR { get; set; }

    public string BELEGNR2 { get; set; }

    public string BUCHUNGSTEXT { get; set; }

    public string BELEGLINK { get; set; }

    public string WAEHRUNGSID { get; set; }

    public string WKURS { get; set; }

    public string KOST1 { get; set; }

    public string KOST2 { get; set; }

    public string BUCH_USTID { get; set; }

    public string BetragVorzeichen { get; set; }

    public double BetragSoll { get; set; }

    public double BetragHaben { get; set; }

    public double BetragEingegeben { get; set; }

    public double HWBETRAG { get; set; }

    public double SKONTIERBETRAG { get; set; }

    /// <summary>
    /// KontenblattGegenkonto sets this to the passed amount for carry-forward counter accounts and
    /// to 0.0 for all others.
    /// </summary>
    public double BetragSaldovortrag { get; set; }

    public double BetragFW { get; set; }

    public double BetragFWSoll { get; set; }

    public double BetragFWHaben { get; set; }

    public string KOSTMENGE { get; set; }

    public string GKOST1 { get; set; }

    public string GKOST2 { get; set; }

    public string VALUTADATUM { get; set; }

    public string NETTODATUM { get; set; }

    public string Faelligkeit { get; set; }

    public string STEUERDATUM { get; set; }

    public string GKOSTLEISTUNGSDATUM { get; set; }

    public string LEISTUNGSDATUM { get; set; }

    public string VORANMELDUNGSZEITRAUM { get; set; }

    public string GBUTEXT { get; set; }

    public string BU_FREIESFELD1 { get; set; }

    public string BU_FREIESFELD2 { get; set; }

    public string BU_FREIESFELD3 { get; set; }

    public string BU_FREIESFELD4 { get; set; }

    public string BU_FREIESFELD5 { get; set; }

    public string BU_FREIESFELD6 { get; set; }

    public string BU_FREIESFELD7 { get; set; }

    public string BU_FREIESFELD8 { get; set; }

    public string BU_FREIESFELD9 { get; set; }

    public string BU_FREIESFELD10 { get; set; }

    public string BU_FREIESFELD11 { get; set; }

    public string BU_FREIESFELD12 { get; set; }

    public string BU_FREIESFELD13 { get; set; }

    public string BU_FREIESFELD14 { get; set; }

    public string BU_FREIESFELD15 { get; set; }

    public string BU_FREIESFELD16 { get; set; }

    public string BU_FREIESFELD17 { get; set; }

    public string BU_FREIESFELD18 { get; set; }

    public string BU_FREIESFELD19 { get; set; }

    public string BU_FREIESFELD20 { get; set; }

    public int FALLART_13b { get; set; }

    public string Torderel_BuSl { get; set; }

    public string Torderel_Steuersatz { get; set; }

    public string Torderel_Eu_Steuersatz { get; set; }

    public string Stapelnummer { get; set; }

    public string Buchungssatznummer { get; set; }

    public string KennungEB { get; set; }

    public string Buchungstyp { get; set; }

    public string Bearbeitungsstatus { get; set; }

    public string Belegpruefungsstatus { get; set; }

    public string Kontobewegungstyp { get; set; }

    public string RolleKonto { get; set; }

    public string Folgebuchungssatzzaehler { get; set; }

    public string BesteuerArtABW { get; set; }

    public string SachverhaltLL { get; set; }

    public string FunktionsergaenzungLL { get; set; }

    public string HauptfunktionstypSteuerschluessel49 { get; set; }

    public string HauptfktNrSchl49 { get; set; }

    public string FktErgSchl49 { get; set; }

    public string Herkunftskz { get; set; }

    public string Stapelidentifikator { get; set; }

    public string Belegidentifikator { get; set; }

    public string Stueck { get; set; }

    public string Gewicht { get; set; }

    public string Gesellschaftername { get; set; }

    public string Beteiligtennummer { get; set; }

    public string Identifikationsnummer { get; set; }

    public string Zeichnernummer { get; set; }

    public string DatumZuordSteuerperiode { get; set; }

    public string GeneralumkehrGU { get; set; }

    public string Land { get; set; }

    public string Landname { get; set; }

    public string SuchstringBelegLink { get; set; }

    /// <summary>
    /// Parsed with DateTime.Parse by the date checks, so it must hold a date string readable in the
    /// current culture.
    /// </summary>
    public string BUCHUNGSDATUMTAG { get; set; }

    /// <summary>
    /// Built with Month.ToString(), so a single-digit month has no leading zero (March gives "3").
    /// </summary>
    public string KaldenderJahrMonat { get; set; }

    public string KaldenderJahrJahr { get; set; }

    public long MANDANT { get; set; }

    public string SortNumber { get; set; }

    /// <summary>
    /// Starts empty rather than null; KontenblattGegenkonto replaces it with the key "7" or "4".
    /// </summary>
    public string BUCHUNGSSL { get; set; } = string.Empty;


    /// <summary>
    /// Defaults to "B" for each new record; the copy constructor overwrites it with the source
    /// value.
    /// </summary>
    public string SATZART { get; set; } = "B";


    /// <summary>
    /// One of "D", "K" or "S" as assigned by the KontoTyp methods; null until one of them runs.
    /// </summary>
    public string TypKonto { get; set; }

    public string TypGegenkonto { get; set; }

    /// <summary>
    /// Only this constructor counts instances in buCount.
    /// </summary>
    public Buchung()
    {
        buCount++;
    }

    /// <summary>
    /// Copies each property of the source one by one except Abgelehnt, which stays false; a new
    /// property must be added here too or copies will lose it. The field initializers run first, so
    /// SATZART and BUCHUNGSSL are briefly "B" and empty before being overwritten.
    /// </summary>
    public Buchung(Buchung existingBuchung)
    {
        BUCHUNGSKREIS = existingBuchung.BUCHUNGSKREIS;
        KONTO = existingBuchung.KONTO;
        UKONTO_KONTO = existingBuchung.UKONTO_KONTO;
        BELEGNR = existingBuchung.BELEGNR;
        BELEGNR2 = existingBuchung.BELEGNR2;
        BELEGDATUM = existingBuchung.BELEGDATUM;
        BETRAG = existingBuchung.BETRAG;
        GEGENKONTO = existingBuchung.GEGENKONTO;
        UKONTO_GKONTO = existingBuchung.UKONTO_GKONTO;
        BUCHUNGSSL = existingBuchung.BUCHUNGSSL;
        BUCHUNGSTEXT = existingBuchung.BUCHUNGSTEXT;
        BELEGLINK = existingBuchung.BELEGLINK;
        KOST1 = existingBuchung.KOST1;
        KOST2 = existingBuchung.KOST2;
        BUCH_USTID = existingBuchung.BUCH_USTID;
        WAEHRUNGSID = existingBuchung.WAEHRUNGSID;
        WKURS = existingBuchung.WKURS;
        BetragFW = existingBuchung.BetragFW;
        BetragFWSoll = existingBuchung.BetragFWSoll;
        BetragFWHaben = existingBuchung.BetragFWHaben;
        BetragSoll = existingBuchung.BetragSoll;
        BetragHaben = existingBuchung.BetragHaben;
        BetragEingegeben = existingBuchung.BetragEingegeben;
        HWBETRAG = existingBuchung.HWBETRAG;
        SKONTIERBETRAG = existingBuchung.SKONTIERBETRAG;
        BetragSaldovortrag = existingBuchung.BetragSaldovortrag;
        BetragVorzeichen = existingBuchung.BetragVorzeichen;
        BUCHSTEUERSL = existingBuchung.BUCHSTEUERSL;
        OPSTEUERSL = existingBuchung.OPSTEUERSL;
        KOSTMENGE = existingBuchung.KOSTMENGE;
        GKOST1 = existingBuchung.GKOST1;
        GKOST2 = existingBuchung.GKOST2;
        VALUTADATUM = existingBuchung.VALUTADATUM;
        NETTODATUM = existingBuchung.NETTODATUM;
        Faelligkeit = existingBuchung.Faelligkeit;
        STEUERDATUM = existingBuchung.STEUERDATUM;
        GKOSTLEISTUNGSDATUM = existingBuchung.GKOSTLEISTUNGSDATUM;
        LEISTUNGSDATUM = existingBuchung.LEISTUNGSDATUM;
        VORANMELDUNGSZEITRAUM = existingBuchung.VORANMELDUNGSZEITRAUM;
        GBUTEXT = existingBuchung.GBUTEXT;
        BU_FREIESFELD1 = existingBuchung.BU_FREIESFELD1;
        BU_FREIESFELD2 = existingBuchung.BU_FREIESFELD2;
        BU_FREIESFELD3 = existingBuchung.BU_FREIESFELD3;
        BU_FREIESFELD4 = existingBuchung.BU_FREIESFELD4;
        BU_FREIESFELD5 = existingBuchung.BU_FREIESFELD5;
        BU_FREIESFELD6 = existingBuchung.BU_FREIESFELD6;
        BU_FREIESFELD7 = existingBuchung.BU_FREIESFELD7;
        BU_FREIESFELD8 = existingBuchung.BU_FREIESFELD8;
        BU_FREIESFELD9 = existingBuchung.BU_FREIESFELD9;
        BU_FREIESFELD10 = existingBuchung.BU_FREIESFELD10;
        BU_FREIESFELD11 = existingBuchung.BU_FREIESFELD11;
        BU_FREIESFELD12 = existingBuchung.BU_FREIESFELD12;
        BU_FREIESFELD13 = existingBuchung.BU_FREIESFELD13;
        BU_FREIESFELD14 = existingBuchung.BU_FREIESFELD14;
        BU_FREIESFELD15 = existingBuchung.BU_FREIESFELD15;
        BU_FREIESFELD16 = existingBuchung.BU_FREIESFELD16;
        BU_FREIESFELD17 = existingBuchung.BU_FREIESFELD17;
        BU_FREIESFELD18 = existingBuchung.BU_FREIESFELD18;
        BU_FREIESFELD19 = existingBuchung.BU_FREIESFELD19;
        BU_FREIESFELD20 = existingBuchung.BU_FREIESFELD20;
        FALLART_13b = existingBuchung.FALLART_13b;
        MOSSEULAND_ISO = existingBuchung.MOSSEULAND_ISO;
        Torderel_BuSl = existingBuchung.Torderel_BuSl;
        Torderel_Steuersatz = existingBuchung.Torderel_Steuersatz;
        Torderel_Eu_Steuersatz = existingBuchung.Torderel_Eu_Steuersatz;
        Stapelnummer = existingBuchung.Stapelnummer;
        Buchungssatznummer = existingBuchung.Buchungssatznummer;
        KennungEB = existingBuchung.KennungEB;
        WjMonat = existingBuchung.WjMonat;
        Buchungstyp = existingBuchung.Buchungstyp;
        Bearbeitungsstatus = existingBuchung.Bearbeitungsstatus;
        Belegpruefungsstatus = existingBuchung.Belegpruefungsstatus;
        Kontobewegungstyp = existingBuchung.Kontobewegungstyp;
        RolleKonto = existingBuchung.RolleKonto;
        Folgebuchungssatzzaehler = existingBuchung.Folgebuchungssatzzaehler;
        BesteuerArtABW = existingBuchung.BesteuerArtABW;
        SachverhaltLL = existingBuchung.SachverhaltLL;
        FunktionsergaenzungLL = existingBuchung.FunktionsergaenzungLL;
        HauptfunktionstypSteuerschluessel49 = existingBuchung.HauptfunktionstypSteuerschluessel49;
        HauptfktNrSchl49 = existingBuchung.HauptfktNrSchl49;
        FktErgSchl49 = existingBuchung.FktErgSchl49;
        Herkunftskz = existingBuchung.Herkunftskz;
        Stapelidentifikator = existingBuchung.Stapelidentifikator;
        Belegidentifikator = existingBuchung.Belegidentifikator;
        Stueck = existingBuchung.Stueck;
        Gewicht = existingBuchung.Gewicht;
        Gesellschaftername = existingBuchung.Gesellschaftername;
        Beteiligtennummer = existingBuchung.Beteiligtennummer;
        Identifikationsnummer = existingBuchung.Identifikationsnummer;
        Zeichnernummer = existingBuchung.Zeichnernummer;
        DatumZuordSteuerperiode = existingBuchung.DatumZuordSteuerperiode;
        GeneralumkehrGU = existingBuchung.GeneralumkehrGU;
        Land = existingBuchung.Land;
        Landname = existingBuchung.Landname;
        SuchstringBelegLink = existingBuchung.SuchstringBelegLink;
        KaldenderJahrMonat = existingBuchung.KaldenderJahrMonat;
        KaldenderJahrJahr = existingBuchung.KaldenderJahrJahr;

        SATZART = existingBuchung.SATZART;
        MANDANT = existingBuchung.MANDANT;
        BUCHUNGSDATUMTAG = existingBuchung.BUCHUNGSDATUMTAG;
        SortNumber = existingBuchung.SortNumber;

        AltKonto = existingBuchung.AltKonto;
        AltGegenkonto = existingBuchung.AltGegenkonto;

        TypKonto = existingBuchung.TypKonto;
        TypGegenkonto = existingBuchung.TypGegenkonto;
    }

    public void NEU_KontoNummernErweiternKonto(long BuKonto, string AltKonto, Faktoren faktoren)
    {
        // The new clearing account is never widened: if BuKonto equals it, KONTO keeps whatever it
        // held before the call.
        if (BuKonto != Convert.ToInt64(faktoren.Neu_Skr_VerrechnungsKonto))
        {
            // Same number length in old and new chart and no chart change: only numbers that would
            // leave the new general-ledger range are rewritten; all others keep KONTO unchanged.
            if (faktoren.Alt_Skr_Laenge_Sachkonten == faktoren.Neu_Skr_Laenge_Sachkonten && !faktoren.KrWechselAktiv)
            {
                if (BuKonto * faktoren.Multiplikator_Sachkonten > Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                {
                    // KrWechselAktiv is false inside this branch, so the personal factor is
                    // applied; with a general-ledger factor 10, bound 99999 and personal factor
                    // 100, BuKonto 12000 gives 120000 > 99999 and KONTO becomes "1200000".
                    KONTO = Convert.ToString(((!faktoren.KrWechselAktiv) ? (BuKonto * faktoren.Multiplikator_Personenkonten) : BuKonto));
                }
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten != faktoren.Neu_Skr_Laenge_Sachkonten && !faktoren.KrWechselAktiv)
            {
                // Different number lengths and no chart change: each number is widened, either as
                // a personal account if the scaled value exceeds the general-ledger bound, or as a
                // general-ledger account otherwise.
                if (BuKonto * faktoren.Multiplikator_Sachkonten > Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                {
                    KONTO = Convert.ToString(((!faktoren.KrWechselAktiv) ? (BuKonto * faktoren.Multiplikator_Personenkonten) : BuKonto));
                }
                else
                {
                    // Scaled value stays within the general-ledger range, e.g. BuKonto 1200 with
                    // factor 10 gives "12000".
                    KONTO = Convert.ToString(((!faktoren.KrWechselAktiv) ? (BuKonto * faktoren.Multiplikator_Sachkonten) : BuKonto));
                }
            }
            else if (long.TryParse(AltKonto, out var result))
            {
                // Reached only while a chart change is active, since both earlier branches require
                // KrWechselAktiv to be false. The length is taken after a round trip through
                // Int64, so leading zeros are dropped: "0012345" counts as 5 digits.
                if (Convert.ToString(Convert.ToInt64(AltKonto)).Length > faktoren.Alt_Skr_Laenge_Sachkonten)
                {
                    // Both arms of the condition multiply by the personal factor, so a long old
                    // number always becomes a personal account; a shorter numeric one leaves KONTO
                    // unchanged.
                    KONTO = Convert.ToString((faktoren.KrWechselAktiv ? (BuKonto * faktoren.Multiplikator_Personenkonten) : (BuKonto * faktoren.Multiplikator_Personenkonten)));
                }
            }
            else
            {
                // Old account text that is not a whole number: KONTO takes BuKonto without any
                // factor.
                KONTO = BuKonto.ToString();
            }
        }
    }

    /// <summary>
    /// Same decision tree as NEU_KontoNummernErweiternKonto, applied to BuGegenKonto and
    /// AltGegenKonto and writing GEGENKONTO.
    /// </summary>
    public void NEU_KontoNummernErweiternGegenKonto(long BuGegenKonto, string AltGegenKonto, Faktoren faktoren)
    {
        if (BuGegenKonto != Convert.ToInt64(faktoren.Neu_Skr_VerrechnungsKonto))
        {
            if (faktoren.Alt_Skr_Laenge_Sachkonten == faktoren.Neu_Skr_Laenge_Sachkonten && !faktoren.KrWechselAktiv)
            {
                if (BuGegenKonto * faktoren.Multiplikator_Sachkonten > Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                {
                    GEGENKONTO = Convert.ToString(((!faktoren.KrWechselAktiv) ? (BuGegenKonto * faktoren.Multiplikator_Personenkonten) : BuGegenKonto));
                }
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten != faktoren.Neu_Skr_Laenge_Sachkonten && !faktoren.KrWechselAktiv)
            {
                if (BuGegenKonto * faktoren.Multiplikator_Sachkonten > Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                {
                    GEGENKONTO = Convert.ToString(((!faktoren.KrWechselAktiv) ? (BuGegenKonto * faktoren.Multiplikator_Personenkonten) : BuGegenKonto));
                }
                else
                {
                    GEGENKONTO = Convert.ToString(((!faktoren.KrWechselAktiv) ? (BuGegenKonto * faktoren.Multiplikator_Sachkonten) : BuGegenKonto));
                }
            }
            else if (long.TryParse(AltGegenKonto, out var _))
            {
                // As for the account, only reached with an active chart change, and leading zeros
                // are dropped before the length is compared.
                if (Convert.ToString(Convert.ToInt64(AltGegenKonto)).Length > faktoren.Alt_Skr_Laenge_Sachkonten)
                {
                    GEGENKONTO = Convert.ToString((faktoren.KrWechselAktiv ? (BuGegenKonto * faktoren.Multiplikator_Personenkonten) : (BuGegenKonto * faktoren.Multiplikator_Personenkonten)));
                }
            }
            else
            {
                GEGENKONTO = BuGegenKonto.ToString();
            }
        }
    }

    /// <summary>
    /// Maps an old carry-forward counter account to its new one. Each kind has two accepted old
    /// numbers, and they are tested in the order general ledger, debtor, creditor, so a number
    /// listed for several kinds maps as general ledger.
    /// </summary>
    public void KontenblattGegenkonto(long GgktoAlt, double Betrag, Faktoren faktoren)
    {
        // A carry-forward match stores the amount in BetragSaldovortrag and sets the booking key
        // to "7".
        if (GgktoAlt == faktoren.Alt_Skr_Sv_Sach || GgktoAlt == faktoren.Alt_Skr_Sv_Sach2)
        {
            GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
            BetragSaldovortrag = Betrag;
            BUCHUNGSSL = 7.ToString();
        }
        else if (GgktoAlt == faktoren.Alt_Skr_Sv_Deb || GgktoAlt == faktoren.Alt_Skr_Sv_Deb2)
        {
            GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
            BetragSaldovortrag = Betrag;
            BUCHUNGSSL = 7.ToString();
        }
        else if (GgktoAlt == faktoren.Alt_Skr_Sv_Kred || GgktoAlt == faktoren.Alt_Skr_Sv_Kred2)
        {
            GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
            BetragSaldovortrag = Betrag;
            BUCHUNGSSL = 7.ToString();
        }
        else
        {
            // Any other old counter account goes to the new clearing account with a zero
            // carry-forward amount and key "4".
            GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            BetragSaldovortrag = 0.0;
            BUCHUNGSSL = 4.ToString();
        }
    }

    /// <summary>
    /// Classifies by the old number scaled with the personal factor, with both range bounds
    /// inclusive and debtors tested before creditors; e.g. factor 10 and debtor range 10000–69999
    /// make old account 1000 (10000) a "D", and anything outside both ranges an "S".
    /// </summary>
    public void KontoTypKontoEinzelbuchung(long Altkonto, Faktoren faktoren)
    {
        if (Altkonto * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Debitoren) && Altkonto * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Debitoren))
        {
            TypKonto = "D";
        }
        else if (Altkonto * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Kreditoren) && Altkonto * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Kreditoren))
        {
            TypKonto = "K";
        }
        else
        {
            TypKonto = "S";
        }
    }

    /// <summary>
    /// Counterpart of KontoTypKontoEinzelbuchung that writes TypGegenkonto.
    /// </summary>
    public void KontoTypGegenkontoEinzelbuchung(long AltGegenkonto, Faktoren faktoren)
    {
        if (AltGegenkonto * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Debitoren) && AltGegenkonto * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Debitoren))
        {
            TypGegenkonto = "D";
        }
        else if (AltGegenkonto * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Kreditoren) && AltGegenkonto * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Kreditoren))
        {
            TypGegenkonto = "K";
        }
        else
        {
            TypGegenkonto = "S";
        }
    }

    /// <summary>
    /// Widening by one factor, as Saldo.KontoNummernErweiternSusaSachKto/PersKto: a general
    /// ledger account keeps its number while a chart change is active, a personal account is
    /// always multiplied.
    /// </summary>
    public void KontoNummernErweiternKontoSachKto(bool KrWechselAktiv, long BuKonto, long FaktorLaengeSachkonten)
    {
        KONTO = Convert.ToString(KrWechselAktiv ? BuKonto : BuKonto * FaktorLaengeSachkonten);
    }

    public void KontoNummernErweiternKontoPersKto(bool KrWechselAktiv, long BuKonto, long FaktorLaengePersonenkonten)
    {
        // KrWechselAktiv is accepted for a uniform signature with the general-ledger variant but
        // does not affect the result.
        KONTO = Convert.ToString(BuKonto * FaktorLaengePersonenkonten);
    }

    /// <summary>
    /// Counterpart of KontoNummernErweiternKontoSachKto writing GEGENKONTO; with no chart change
    /// and factor 10, 1200 becomes "12000".
    /// </summary>
    public void KontoNummernErweiternGgKtoSachKto(bool KrWechselAktiv, long BuGegenKonto, long FaktorLaengeSachkonten)
    {
        GEGENKONTO = Convert.ToString(KrWechselAktiv ? BuGegenKonto : BuGegenKonto * FaktorLaengeSachkonten);
    }

    /// <summary>
    /// Counterpart of KontoNummernErweiternKontoPersKto writing GEGENKONTO.
    /// </summary>
    public void KontoNummernErweiternGgktoPersKto(bool KrWechselAktiv, long BuGegenKonto, long FaktorLaengePersonenkonten)
    {
        GEGENKONTO = Convert.ToString(BuGegenKonto * FaktorLaengePersonenkonten);
    }

    /// <summary>
    /// Classifies the account like KontoTypKontoEinzelbuchung (by the old number scaled with the
    /// personal factor, inclusive bounds) and widens KONTO by the factor of its type.
    /// </summary>
    public void KontoTyp(long Altkonto, long FaktorLaengePersonenkonten, long VonDebitoren, long BisDebitoren, long VonKreditoren, long BisKreditoren, bool KrWechselAktiv, long FaktorLaengeSachkonten)
    {
        if (Altkonto * FaktorLaengePersonenkonten >= VonDebitoren && Altkonto * FaktorLaengePersonenkonten <= BisDebitoren)
        {
            TypKonto = "D";
        }
        else if (Altkonto * FaktorLaengePersonenkonten >= VonKreditoren && Altkonto * FaktorLaengePersonenkonten <= BisKreditoren)
        {
            TypKonto = "K";
        }
        else
        {
            TypKonto = "S";
        }

        // Widening starts from the current KONTO, not from Altkonto, so KONTO must already hold
        // the converted number. Convert.ToInt64 throws FormatException on non-numeric text and
        // yields 0 on null.
        if (TypKonto == "S")
        {
            KontoNummernErweiternKontoSachKto(KrWechselAktiv, Convert.ToInt64(KONTO), FaktorLaengeSachkonten);
        }
        else
        {
            KontoNummernErweiternKontoPersKto(KrWechselAktiv, Convert.ToInt64(KONTO), FaktorLaengePersonenkonten);
        }
    }

    /// <summary>
    /// Places the receipt files of the listed paths into the client's export folder and records
    /// that folder in faktoren.PathExportBelege for later steps.
    /// </summary>
    public void BelegeKopieren(Faktoren faktoren, List<string> ListeOriginalBelege)
    {
        string zielOrdner = "";
        string quellOrdner = "";
        // With Chk_Buchungen off, no folder is created and PathExportBelege keeps its previous
        // value.
        if (!faktoren.Chk_Buchungen)
        {
            return;
        }

        // For a TORDEREL provider the folder contains the adviser number and the old client number.
        // Otherwise it contains the new client number. Dots are removed from Wj_Beginn, so
        // "dd.mm.yyyy" becomes "ddmmyyyy" as the folder name.
        if (faktoren.ProviderName.ToLower() == "torderel")
        {
            zielOrdner = System.IO.Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt.ToString(), "Fibu", faktoren.Wj_Beginn.Replace(".", ""));
        }
        else
        {
            zielOrdner = System.IO.Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", faktoren.Wj_Beginn.Replace(".", ""));
        }

        // The folder is created before the loop so every file operation has an existing target;
        // this also happens when the list is empty.
        if (!System.IO.Directory.Exists(zielOrdner))
        {
            System.IO.Directory.CreateDirectory(zielOrdner);
        }
        faktoren.PathExportBelege = zielOrdner;

        // Each entry is a full file path; its folder and name are split so the target keeps the
        // same file name.
        foreach (string ListeOriginalBeleg in ListeOriginalBelege)
        {
            quellOrdner = System.IO.Path.GetDirectoryName(ListeOriginalBeleg);
            string fileName = System.IO.Path.GetFileName(ListeOriginalBeleg);
            try
            {
                // A file whose name already exists in the target is skipped, so the first file
                // with a given name wins and later ones with that name are neither moved nor
                // copied.
                if (!System.IO.File.Exists(System.IO.Path.Combine(zielOrdner, fileName)))
                {
                    // DokumenteBewegen equal to 1 moves the original away; any other value leaves
                    // it in place and copies it. An exception for one file is caught and ignored,
                    // and the loop continues with the next entry.
                    if (faktoren.DokumenteBewegen == 1)
                        FileSystem.MoveFile(System.IO.Path.Combine(quellOrdner, fileName), System.IO.Path.Combine(zielOrdner, fileName), overwrite: true);
                    else
                        FileSystem.CopyFile(System.IO.Path.Combine(quellOrdner, fileName), System.IO.Path.Combine(zielOrdner, fileName), overwrite: true);
                }
            }
            catch (Exception)
            {
            }
        }
    }

    /// <summary>
    /// Shows the exception with row number i and the record's key fields in a modal OK/Cancel
    /// dialog and blocks until the user answers.
    /// </summary>
    public object ErrorResult(Exception e, long i)
    {
        string resultString = "";
        // Only OK counts as "go on with the next record"; Cancel and closing the dialog both give
        // an empty string, which the text presents as aborting the preparation.
        if (DialogResult.OK == MessageBox.Show(string.Concat(e.Message, "\r\n\r\nin Zeile: " + i + "\r\n\r\nAltkonto: " + AltKonto + "\r\nKonto: " + KONTO + "\r\nBelegdatum: " + BELEGDATUM + "\r\n\r\nGegenkonto: " + AltGegenkonto + "\r\n\r\nBetrag: " + BETRAG + "\r\n\r\n\r\nOK = Nächster Buchungssatz\r\n\r\nAbbrechen = Aufbereitung abbrechen"), "Hinweis Buchungssätze", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
        {
            resultString = "OK";
        }
        else
        {
            resultString = "";
        }

        // Returned as object, so callers compare the boxed string with "OK".
        return resultString;
    }

    /// <summary>
    /// Clamps BELEGDATUM into the fiscal year and, only when clamping happens, moves
    /// BUCHUNGSDATUMTAG to the same boundary and recomputes WjMonat and the calendar month and year
    /// from it. A date inside the year leaves every property unchanged.
    /// </summary>
    public object BelegdatumsPruefung_mit_BuchungsdatumTag(DateTime Belegdatum, Faktoren faktoren)
    {
        // BELEGDATUM, Wj_Ende and Wj_Beginn are parsed with DateTime.Parse in the current culture,
        // so an unreadable or null value throws here.
        if (DateTime.Parse(BELEGDATUM) > DateTime.Parse(faktoren.Wj_Ende))
        {
            BELEGDATUM = faktoren.Wj_Ende;
            BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
            // WjMonat is derived from the clamped day, so a date after the year end ends up in the
            // month of Wj_Ende.
            WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, BUCHUNGSDATUMTAG);
            KaldenderJahrMonat = DateTime.Parse(BUCHUNGSDATUMTAG).Month.ToString();
            KaldenderJahrJahr = DateTime.Parse(BUCHUNGSDATUMTAG).Year.ToString();
        }
        else if (DateTime.Parse(BELEGDATUM) < DateTime.Parse(faktoren.Wj_Beginn))
        {
            BELEGDATUM = faktoren.Wj_Beginn;
            BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
            WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, BUCHUNGSDATUMTAG);
            KaldenderJahrMonat = DateTime.Parse(BUCHUNGSDATUMTAG).Month.ToString();
            KaldenderJahrJahr = DateTime.Parse(BUCHUNGSDATUMTAG).Year.ToString();
        }

        // Returns the argument boxed as passed; the clamped date is only visible through
        // BELEGDATUM.
        return Belegdatum;
    }

    /// <summary>
    /// Same clamping of BELEGDATUM as BelegdatumsPruefung_mit_BuchungsdatumTag, but
    /// BUCHUNGSDATUMTAG, WjMonat and the calendar fields stay as they were.
    /// </summary>
    public object BelegdatumsPruefung_ohne_BuchungsdatumTag(DateTime Belegdatum, Faktoren faktoren)
    {
        if (DateTime.Parse(BELEGDATUM) > DateTime.Parse(faktoren.Wj_Ende))
        {
            BELEGDATUM = faktoren.Wj_Ende;
        }
        else if (DateTime.Parse(BELEGDATUM) < DateTime.Parse(faktoren.Wj_Beginn))
        {
            BELEGDATUM = faktoren.Wj_Beginn;
        }

        return Belegdatum;
    }

    /// <summary>
    /// Clamps BUCHUNGSDATUMTAG into the fiscal year and recomputes WjMonat and the calendar month
    /// and year when it does; BELEGDATUM is not touched.
    /// </summary>
    public object BuchungsDatumTag_Pruefung(string Datum, Faktoren faktoren)
    {
        if (DateTime.Parse(BUCHUNGSDATUMTAG) > DateTime.Parse(faktoren.Wj_Ende))
        {
            Datum = faktoren.Wj_Ende;
            BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
            WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, BUCHUNGSDATUMTAG);
            KaldenderJahrMonat = DateTime.Parse(BUCHUNGSDATUMTAG).Month.ToString();
            KaldenderJahrJahr = DateTime.Parse(BUCHUNGSDATUMTAG).Year.ToString();
        }
        else if (DateTime.Parse(BUCHUNGSDATUMTAG) < DateTime.Parse(faktoren.Wj_Beginn))
        {
            Datum = faktoren.Wj_Beginn;
            BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
            WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, BUCHUNGSDATUMTAG);
            KaldenderJahrMonat = DateTime.Parse(BUCHUNGSDATUMTAG).Month.ToString();
            KaldenderJahrJahr = DateTime.Parse(BUCHUNGSDATUMTAG).Year.ToString();
        }

        // Unlike the Belegdatum checks, the result reflects the clamping: the boundary string when
        // the day was out of range, otherwise the Datum argument unchanged.
        return Datum;
    }

    /// <summary>
    /// Converts AltKonto into KONTO in three steps: old-chart conversion, optional sub-account
    /// split, then widening by a factor chosen from thresholds. Returns KONTO and sets Abgelehnt
    /// when the result is not numeric.
    /// </summary>
    public string Ermitteln_Konto(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Unterkonto unterkonto)
    {
        KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(AltKonto, faktoren.KrWechselAktiv);
        string[] array;
        // A sub-account may be separated by '.' or ','; '.' is checked first, so a text with both
        // is split on '.'.
        if (KONTO.Contains("."))
        {
            array = KONTO.Split('.');
        }
        else if (KONTO.Contains(","))
        {
            array = KONTO.Split(',');
        }
        else
        {
            // Without a separator the empty array makes the sub-account step skip.
            array = new string[0];
        }

        // Only the first two parts reach Unterkonto, e.g. "1200.5" gives ("1200", "5"); KONTO and
        // UKONTO_KONTO are then taken from its result.
        if (array.Length > 1)
        {
            unterkonto.UnterkontoBuchungErmitteln(array[0], array[1]);
            UKONTO_KONTO = unterkonto.UKTO_KONTONR;
            KONTO = unterkonto.KONTO;
        }

        // Non-numeric text skips all widening and leaves KONTO as converted, with Abgelehnt set.
        if (double.TryParse(KONTO, out var _))
        {
            if (faktoren.KrWechselAktiv)
            {
                // Standard chart change: only an old number above the general-ledger bound divided
                // by its factor is widened, using the personal factor; e.g. bound 99990 and factor
                // 10 give 9999, so AltKonto 10000 is widened and 1200 keeps its converted value.
                if (faktoren.KrWechselStandard)
                {
                    if (Convert.ToDouble(AltKonto) > Convert.ToDouble(faktoren.Neu_Skr_Bis_Sachkonten / faktoren.Multiplikator_Sachkonten))
                    {
                        KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                }
                else if (Convert.ToDouble(KONTO) < Convert.ToDouble(faktoren.Neu_Skr_Von_Debitoren / faktoren.Multiplikator_Personenkonten_VorPraefix))
                {
                    // Other chart changes and the no-change case use the converted number against
                    // the debtor start divided by the prefix factor; e.g. start 100000 and prefix
                    // factor 10 give 10000, so 1200 is multiplied by the general-ledger factor.
                    KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
                }
                else
                {
                    KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
                }
            }
            else if (Convert.ToDouble(KONTO) < Convert.ToDouble(faktoren.Neu_Skr_Von_Debitoren / faktoren.Multiplikator_Personenkonten_VorPraefix))
            {
                // Same threshold as with a non-standard chart change; a value equal to the
                // threshold is not below it and takes the personal factor instead.
                KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
            }
            else
            {
                KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
            }
        }
        else
        {
            // The record is only marked here; KONTO still holds the unconverted text and is
            // returned as such.
            Abgelehnt = true;
        }

        return KONTO;
    }

    /// <summary>
    /// Same steps and thresholds as Ermitteln_Konto, applied to AltGegenkonto and writing
    /// GEGENKONTO and UKONTO_GKONTO.
    /// </summary>
    public string Ermitteln_Gegenkonto(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Unterkonto unterkonto)
    {
        GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(AltGegenkonto, faktoren.KrWechselAktiv);
        // Only '.' separates a sub-account here, whereas Ermitteln_Konto also splits on ','.
        string[] array = GEGENKONTO.Split('.');
        if (array.Length > 1)
        {
            unterkonto.UnterkontoBuchungErmitteln(array[0], array[1]);
            UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
            GEGENKONTO = unterkonto.KONTO;
        }

        // The standard chart-change test compares AltGegenkonto, while the other thresholds
        // compare the converted GEGENKONTO.
        if (double.TryParse(GEGENKONTO, out var _))
        {
            if (faktoren.KrWechselAktiv)
            {
                if (faktoren.KrWechselStandard)
                {
                    if (Convert.ToDouble(AltGegenkonto) > Convert.ToDouble(faktoren.Neu_Skr_Bis_Sachkonten / faktoren.Multiplikator_Sachkonten))
                    {
                        GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                }
                else if (Convert.ToDouble(GEGENKONTO) < Convert.ToDouble(faktoren.Neu_Skr_Von_Debitoren / faktoren.Multiplikator_Personenkonten_VorPraefix))
                {
                    GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Sachkonten);
                }
                else
                {
                    GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Personenkonten);
                }
            }
            else if (Convert.ToDouble(GEGENKONTO) < Convert.ToDouble(faktoren.Neu_Skr_Von_Debitoren / faktoren.Multiplikator_Personenkonten_VorPraefix))
            {
                GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Sachkonten);
            }
            else
            {
                GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Personenkonten);
            }
        }
        else
        {
            Abgelehnt = true;
        }

        return GEGENKONTO;
    }

    /// <summary>
    /// Variant for a chart where the kind of account is already known: after conversion and
    /// sub-account split, the number is always multiplied by the general-ledger factor with no
    /// threshold test, e.g. 1200 with factor 10 becomes "12000".
    /// </summary>
    public string Ermitteln_Konto_Eindeutig_Sachkonten(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Unterkonto unterkonto)
    {
        KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(AltKonto, faktoren.KrWechselAktiv);
        string[] array = KONTO.Split('.');
        if (array.Length > 1)
        {
            unterkonto.UnterkontoBuchungErmitteln(array[0], array[1]);
            UKONTO_KONTO = unterkonto.UKTO_KONTONR;
            KONTO = unterkonto.KONTO;
        }

        if (double.TryParse(KONTO, out var _))
        {
            // Convert.ToInt64 needs a whole number, so text that parses only as a decimal number
            // throws here.
            KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
        }
        else
        {
            Abgelehnt = true;
        }

        return KONTO;
    }

    /// <summary>
    /// Like Ermitteln_Konto_Eindeutig_Sachkonten but always applies the personal factor, e.g. 10000
    /// with factor 10 becomes "100000"; non-numeric text sets Abgelehnt and is returned unchanged.
    /// </summary>
    public string Ermitteln_Konto_Eindeutig_Personenkonten(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Unterkonto unterkonto)
    {
        KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(AltKonto, faktoren.KrWechselAktiv);
        string[] array = KONTO.Split('.');
        if (array.Length > 1)
        {
            unterkonto.UnterkontoBuchungErmitteln(array[0], array[1]);
            UKONTO_KONTO = unterkonto.UKTO_KONTONR;
            KONTO = unterkonto.KONTO;
        }

        if (double.TryParse(KONTO, out var _))
        {
            KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
        }
        else
        {
            Abgelehnt = true;
        }

        return KONTO;
    }

    /// <summary>
    /// Counter-account version of Ermitteln_Konto_Eindeutig_Sachkonten: converts AltGegenkonto,
    /// fills UKONTO_GKONTO on a '.' split and always applies the general-ledger factor.
    /// </summary>
    public string Ermitteln_Gegenkonto_Eindeutig_Sachkonten(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Unterkonto unterkonto)
    {
        GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(AltGegenkonto, faktoren.KrWechselAktiv);
        string[] array = GEGENKONTO.Split('.');
        if (array.Length > 1)
        {
            unterkonto.UnterkontoBuchungErmitteln(array[0], array[1]);
            UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
            GEGENKONTO = unterkonto.KONTO;
        }

        if (double.TryParse(GEGENKONTO, out var _))
        {
            GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Sachkonten);
        }
        else
        {
            Abgelehnt = true;
        }

        return GEGENKONTO;
    }

    /// <summary>
    /// Counter-account version of Ermitteln_Konto_Eindeutig_Personenkonten: converts AltGegenkonto,
    /// fills UKONTO_GKONTO on a '.' split and always applies the personal factor.
    /// </summary>
    public string Ermitteln_Gegenkonto_Eindeutig_Personenkonten(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Unterkonto unterkonto)
    {
        GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(AltGegenkonto, faktoren.KrWechselAktiv);
        string[] array = GEGENKONTO.Split('.');
        if (array.Length > 1)
        {
            unterkonto.UnterkontoBuchungErmitteln(array[0], array[1]);
            UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
            GEGENKONTO = unterkonto.KONTO;
        }

        if (double.TryParse(GEGENKONTO, out var _))
        {
            GEGENKONTO = Convert.ToString(Convert.ToInt64(GEGENKONTO) * faktoren.Multiplikator_Personenkonten);
        }
        else
        {
            Abgelehnt = true;
        }

        return GEGENKONTO;
    }
}
