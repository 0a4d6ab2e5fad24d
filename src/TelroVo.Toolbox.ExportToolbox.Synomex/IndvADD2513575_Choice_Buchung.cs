/*
 * Turns one account-sheet row (RwKontenblatt) into a flat export record and writes it as one
 * delimited text line. The constructor copies the row's posting data and its booking's free
 * fields, and applies an optional cost-centre override chosen by kostkreis. It also looks up a VAT
 * id through the customer settings and the personal-account list. HeaderBuchung and StringAusgabe
 * both take the delimiter from Faktoren and write the same 50 columns in the same order, with no
 * trailing delimiter, so any column change must be made in both.
 */
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    class IndvADD2513575_Choice_Buchung
    {
        /// <summary>
        /// The caller-supplied betrag, menge and kostenstelle are used only when kostkreis is 1 or
        /// 2. Settings and listePersonenkonten only feed UStIDNr, and wj only supplies the
        /// fiscal-year bounds.
        /// </summary>
        public IndvADD2513575_Choice_Buchung(RwKontenblatt rwKontenblatt, decimal betrag, string kostenstelle, decimal menge, int mandantenNr, int kostkreis, List<IndvADD2513575_Choice_CustomerSettings> settings, RwFibuWJ wj, List<IndvADD2513575_Choice_Personenkontenstamm> listePersonenkonten, DateTime exportdatum)
        {
            // GetBuchung can yield null. In that case BuchungsId and the free fields stay null,
            // and they export as empty values ("" inside quotes).
            RwBuchung BU = rwKontenblatt.GetBuchung;
            MANDANT = mandantenNr;
            KONTO = Convert.ToInt64(rwKontenblatt.m_Konto);
            Unterkonto = rwKontenblatt.m_FilialNr;
            BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;
            BELEGDATUM = rwKontenblatt.m_BelegDatum;
            BELEGNR = rwKontenblatt.m_BelegNr.Trim();
            BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            GEGENKONTO = rwKontenblatt.m_Gegenkonto;
            // Only CR LF pairs are removed, so each posting stays on one output line; a lone CR or
            // LF is kept.
            BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace("\r\n", "");
            BELEGNR2 = rwKontenblatt.m_BelegNr2.Trim();
            BUCHUNGSDATUM = rwKontenblatt.m_BuchungsDatum;
            // Periode and BuchungsMonat hold the same month. Periode is written under the header
            // "BuchungsMonat" and BuchungsMonat under "BuchMonat".
            Periode = rwKontenblatt.m_Buchungsmonat.ToString();
            ErfassungsDatum = rwKontenblatt.m_Erfassungsdatum;
            ErfasstVon = rwKontenblatt.m_ErfasstVon;
            AenderungsDatum = rwKontenblatt.m_GeaendertAm;
            GeaendertVon = rwKontenblatt.m_GeaendertVon;
            FALLART_13b = rwKontenblatt.m_13bFallart;
            BuchungsJahr = rwKontenblatt.m_Buchungsjahr.ToString();
            BuchungsMonat = rwKontenblatt.m_Buchungsmonat.ToString();
            JournalSeite = rwKontenblatt.m_JournalSeite.ToString();
            KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
            WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            WKURS = rwKontenblatt.m_Kurs;
            // "F2" always gives two decimals with the current culture's separator: 1234.5 becomes
            // "1234,50" under a German culture. BETRAG, by contrast, is later written unformatted.
            TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag.ToString("F2");
            VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum;
            LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
            BELEGLINK = rwKontenblatt.m_BelegLink;

            // Only 0 counts as not reconciled; every other value yields "Ja".
            if (rwKontenblatt.m_IsAbgestimmt == 0)
            {
                Abgestimmt = "Nein";
            }
            else
            {
                Abgestimmt = "Ja";
            }

            if (BU != null)
            {
                BuchungsId = BU.m_BuchungsId;

                // Only indexes 1 to 15 are read, so BU_FREIESFELD16 to 20 are never filled here.
                BU_FREIESFELD1 = BU[1];
                BU_FREIESFELD2 = BU[2];
                BU_FREIESFELD3 = BU[3];
                BU_FREIESFELD4 = BU[4];
                BU_FREIESFELD5 = BU[5];
                BU_FREIESFELD6 = BU[6];
                BU_FREIESFELD7 = BU[7];
                BU_FREIESFELD8 = BU[8];
                BU_FREIESFELD9 = BU[9];
                BU_FREIESFELD10 = BU[10];
                BU_FREIESFELD11 = BU[11];
                BU_FREIESFELD12 = BU[12];
                BU_FREIESFELD13 = BU[13];
                BU_FREIESFELD14 = BU[14];
                BU_FREIESFELD15 = BU[15];
            }

            // With 0 the row's own cost centres, amount and quantity are kept. 1 or 2 replaces
            // only KOST1 or only KOST2 with kostenstelle and takes the passed betrag and menge.
            // Any other value leaves KOST1 and KOST2 null and BETRAG and KOSTMENGE at 0.
            switch(kostkreis)
            {
                case 0: //keine Übersteuerung der Kostenstelle
                    KOST1 = rwKontenblatt.m_Kost1;
                    KOST2 = rwKontenblatt.m_Kost2;
                    // Converting decimal to double can lose digits beyond about 15 significant
                    // places.
                    BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);
                    KOSTMENGE = Convert.ToDouble(rwKontenblatt.m_Menge);
                    break;
                case 1: //Übersteuerung der Kostenstelle in der 1. Kostenstelle
                    KOST1 = kostenstelle;
                    KOST2 = rwKontenblatt.m_Kost2;
                    BETRAG = Convert.ToDouble(betrag);
                    KOSTMENGE = Convert.ToDouble(menge);
                    break;
                case 2: //Übersteuerung der Kostenstelle in der 2. Kostenstelle
                    KOST1 = rwKontenblatt.m_Kost1;
                    KOST2 = kostenstelle;
                    BETRAG = Convert.ToDouble(betrag);
                    KOSTMENGE = Convert.ToDouble(menge);
                    break;
            }

            // UStIDNr is set only when three lookups all succeed: a settings entry whose Mandant
            // text equals the client number, whose Konten contains this KONTO as text, and a
            // personal account matching the counter account. Example: client 12 and entry
            // "12|1200;1300" give Konten ["1200","1300"]. KONTO 1300 matches, and the USTID of the
            // person whose KONTO text equals GEGENKONTO is taken. In every other case UStIDNr
            // stays null.
            if (settings.Count > 0)
            {
                if (settings.Any(x => x.Mandant.Equals(mandantenNr.ToString())))
                {
                    // If several entries share the same Mandant, only the first one is used.
                    IndvADD2513575_Choice_CustomerSettings ssettings = settings.Where(x => x.Mandant.Equals(mandantenNr.ToString())).First();
                    if (ssettings.Konten.Any(x => x.Equals(KONTO.ToString())))
                    {
                        // This is an exact, untrimmed string comparison against the
                        // counter-account text, so differing leading zeros or spaces mean no
                        // match.
                        IndvADD2513575_Choice_Personenkontenstamm tmpPerson = listePersonenkonten.Where(x => x.KONTO.ToString().Equals(rwKontenblatt.m_Gegenkonto)).FirstOrDefault();
                        if(tmpPerson!=null)
                        {
                            UStIDNr = tmpPerson.USTID;
                        }

                    }
                }
            }

            // The fiscal-year bounds and the export date are stored on the record but are not
            // among the columns written by StringAusgabe.
            WirtschaftsjahrAnfang = wj.m_Beginn;
            WirtschaftsjahrEnde = wj.m_Ende;

            Exportdatum = exportdatum;
        }
        public Int64 MANDANT { get; set; }
        public Int64 KONTO { get; set; }
        public Int64 UKONTO_KONTO { get; set; }
        public string GEGENKONTO { get; set; }
        public Int64 UKONTO_GKONTO { get; set; }
        public DateTime BUCHUNGSDATUM { get; set; }
        public DateTime BUCHUNGSDATUMTAG { get; set; }
        public Double BETRAG { get; set; }
        public string BUCHUNGSTEXT { get; set; }
        public DateTime BELEGDATUM { get; set; }
        public DateTime VALUTADATUM { get; set; }
        public DateTime NETTODATUM { get; set; }
        public string BELEGNR { get; set; }
        public string BELEGNR2 { get; set; }
        public string BUCHUNGSSL { get; set; }
        public string WAEHRUNGSID { get; set; }
        public string KOST1 { get; set; }
        public string KOST2 { get; set; }
        public Double KOSTMENGE { get; set; }
        public Int64 GKOST1 { get; set; }
        public Int64 GKOST2 { get; set; }
        public Double GKOSTMENGE { get; set; }
        public Double SKONTIERBETRAG { get; set; }
        public string CPDNAME { get; set; }
        public string CPDBRANCHE { get; set; }
        public string CPDSTRASSE { get; set; }
        public string CPDLAND { get; set; }
        public string CPDPLZ { get; set; }
        public string CPDORT { get; set; }
        public string CPD_BLZ { get; set; }
        public string CPD_KONTONR { get; set; }
        public string CPD_BANKNAME { get; set; }
        public string CPD_IBAN { get; set; }
        public string CPD_SWIFT { get; set; }
        public int ABW_ZAHLUNGSART { get; set; }
        public int ABW_ZAHLSL { get; set; }
        public string GBUTEXT { get; set; }
        public Double KONTROLLSUMME { get; set; }
        public string BUCHSTEUERSL { get; set; }
        public string OPSTEUERSL { get; set; }
        public string BuchSteuerProzent { get; set; }
        public string BELEGLINK { get; set; }
        public Double WKURS { get; set; }
        public Double HWBETRAG { get; set; }
        public int FILIALEOP { get; set; }
        public string BUCH_USTID { get; set; }
        public string ABW_SORTIERSL { get; set; }
        public Double BUCHUNGSKONTO { get; set; }
        public int MAHNSTATUS { get; set; }
        public string SPERRTEXT { get; set; }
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
        public string STEUERDATUM { get; set; }
        public string BU_BANKVERB_BANKNAME { get; set; }
        public string BU_BANKVERB_BLZ { get; set; }
        public string BU_BANKVERB_KONTONR { get; set; }
        public string BU_BANKVERB_IBAN { get; set; }
        public string BU_BANKVERB_SWIFT { get; set; }
        public string BU_BANKVERB_SEPAMANDATREFERENZ { get; set; }
        public Int32 BUCHUNGSKREIS { get; set; }
        public string FALLART_13b { get; set; }
        public string MOSSEULAND_ISO { get; set; }
        public DateTime LEISTUNGSDATUM { get; set; }
        public DateTime VORANMELDUNGSZEITRAUM { get; set; }
        public DateTime KOSTLEISTUNGSDATUM { get; set; }
        public DateTime GKOSTLEISTUNGSDATUM { get; set; }
        public DateTime ErfassungsDatum { get; set; }
        public DateTime AenderungsDatum { get; set; }
        public string BuchungsJahr { get; set; }
        public string BuchungsMonat { get; set; }
        public string Periode { get; set; }
        public string TransaktionsBetrag { get; set; }
        public string JournalSeite { get; set; }
        public string GeaendertVon { get; set; }
        public string WaehrungKuerzel { get; set; }
        public string BuchungsId { get; set; }
        public string ErfasstVon { get; set; }
        public string Unterkonto { get; set; }
        public string Abgestimmt { get; set; }
        public string Abstimmkreis { get; set; }
        public string UStIDNr { get; set; }
        public DateTime WirtschaftsjahrAnfang { get; set; }
        public DateTime WirtschaftsjahrEnde { get; set; }
        public DateTime Exportdatum { get; set; }

        /// <summary>
        /// Builds the 50 column titles in exactly the order StringAusgabe writes the values. Each
        /// title is followed by the delimiter except the last.
        /// </summary>
        public string HeaderBuchung(Faktoren faktoren)
        {
            string ergebnis = "";

            string del = faktoren.Delimiter;

            ergebnis += "Mandant" + del;
            ergebnis += "Konto" + del;
            ergebnis += "Unterkonto" + del;
            ergebnis += "BK" + del;
            ergebnis += "B-SL" + del;
            ergebnis += "Belegdatum" + del;
            ergebnis += "BelegNr.1" + del;
            ergebnis += "SSL" + del;
            ergebnis += "Ggkto" + del;
            ergebnis += "Betrag" + del;
            ergebnis += "Buchungstext" + del;
            ergebnis += "Kost1" + del;
            ergebnis += "Kost2" + del;
            ergebnis += "Menge" + del;
            ergebnis += "BelegNr.2" + del;
            ergebnis += "BuchungsMonat" + del;
            ergebnis += "Angelegt am" + del;
            ergebnis += "Angelegt von" + del;
            ergebnis += "Geändert am" + del;
            ergebnis += "Geändert von" + del;
            ergebnis += "13bFallArt" + del;
            ergebnis += "BuchJahr" + del;
            ergebnis += "BuchMonat" + del;
            ergebnis += "Journalseite" + del;
            ergebnis += "KostLeistDat" + del;
            ergebnis += "Waehrung" + del;
            ergebnis += "W-Kuerzel" + del;
            ergebnis += "Kurs" + del;
            ergebnis += "TransaktBetrag" + del;
            ergebnis += "VerstZeitRaum" + del;
            ergebnis += "Leistungsdatum" + del;
            ergebnis += "Beleglink" + del;
            ergebnis += "FF1" + del;
            ergebnis += "FF2" + del;
            ergebnis += "FF3" + del;
            ergebnis += "FF4" + del;
            ergebnis += "FF5" + del;
            // BuchID sits between FF5 and FF6 to mirror the value order in StringAusgabe.
            ergebnis += "BuchID" + del;
            ergebnis += "FF6" + del;
            ergebnis += "FF7" + del;
            ergebnis += "FF8" + del;
            ergebnis += "FF9" + del;
            ergebnis += "FF10" + del;
            ergebnis += "FF11" + del;
            ergebnis += "FF12" + del;
            ergebnis += "FF13" + del;
            ergebnis += "FF14" + del;
            ergebnis += "FF15" + del;
            ergebnis += "Abgestimmt" + del;
            ergebnis += "UStIDNr";

            return ergebnis;
        }

        /// <summary>
        /// Concatenates the 50 values into one line without a trailing delimiter. Dates go through
        /// pruefungdatum, and null strings become empty text.
        /// </summary>
        public string StringAusgabe(Faktoren faktoren)
        {
            string ergebnis = "";

            string del = faktoren.Delimiter;

            ergebnis += MANDANT.ToString() + del;
            ergebnis += KONTO.ToString() + del;
            ergebnis += Unterkonto + del;
            ergebnis += BUCHUNGSKREIS.ToString() + del;
            ergebnis += BUCHUNGSSL + del;
            // Dates use the current culture's short date format, so the output changes with the
            // machine's regional settings.
            ergebnis += pruefungdatum(BELEGDATUM) + del;
            // Quotes are added around text fields. A quote character inside the document numbers
            // or the posting text is doubled; in the other text fields it is not escaped.
            ergebnis += "\"" + BELEGNR.Replace("\"", "\"\"") + "\"" + del;
            ergebnis += BUCHSTEUERSL + del;
            ergebnis += GEGENKONTO + del;
            // Written with the current culture's default double format, for example 12.5 becomes
            // "12,5" under a German culture.
            ergebnis += BETRAG.ToString() + del;
            // When the flag is set, semicolons are replaced before quotes are doubled, so "A;B"
            // with replacement "," becomes "A,B" in quotes. A quote used as the replacement
            // character would also be doubled.
            if(faktoren.ChkSemikolonBuchungstext == false)
            {
                ergebnis += "\"" + BUCHUNGSTEXT.Replace("\"", "\"\"") + "\"" + del;
            }
            else
            {
                ergebnis += "\"" + BUCHUNGSTEXT.Replace(";", faktoren.ReplaceCharBuchungstext).Replace("\"", "\"\"") + "\"" + del;
            }
            ergebnis += KOST1 + del;
            ergebnis += KOST2 + del;
            ergebnis += KOSTMENGE.ToString() + del;
            ergebnis += "\"" + BELEGNR2.Replace("\"", "\"\"") + "\"" + del;
            ergebnis += Periode + del;
            ergebnis += pruefungdatum(ErfassungsDatum) + del;
            ergebnis += "\"" + ErfasstVon + "\"" + del;
            ergebnis += pruefungdatum(AenderungsDatum) + del;
            ergebnis += "\"" + GeaendertVon + "\"" + del;
            ergebnis += FALLART_13b + del;
            ergebnis += BuchungsJahr + del;
            ergebnis += BuchungsMonat + del;
            ergebnis += JournalSeite + del;
            ergebnis += pruefungdatum(KOSTLEISTUNGSDATUM) + del;
            ergebnis += WAEHRUNGSID + del;
            ergebnis += WaehrungKuerzel + del;
            ergebnis += WKURS.ToString() + del;
            ergebnis += TransaktionsBetrag + del;
            ergebnis += pruefungdatum(VORANMELDUNGSZEITRAUM) + del;
            ergebnis += pruefungdatum(LEISTUNGSDATUM) + del;            
            ergebnis += "\"" + BELEGLINK + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD1 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD2 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD3 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD4 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD5 + "\"" + del;
            // BuchungsId is written without quotes, unlike the free fields around it.
            ergebnis += BuchungsId + del;
            ergebnis += "\"" + BU_FREIESFELD6 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD7 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD8 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD9 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD10 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD11 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD12 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD13 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD14 + "\"" + del;
            ergebnis += "\"" + BU_FREIESFELD15 + "\"" + del;
            ergebnis += Abgestimmt + del;
            // Last column with no trailing delimiter; a null UStIDNr leaves it empty.
            ergebnis += UStIDNr;
            return ergebnis;            
        }

        /// <summary>
        /// The OLE automation zero date 30.12.1899 marks an empty date and is exported as an empty
        /// field. The zero date is built from its parts, so the comparison does not depend on the
        /// current culture.
        /// </summary>
        private string pruefungdatum(DateTime datum)
        {
            string ergebnis = "";
            if (datum == new DateTime(1899, 12, 30))
            {
                ergebnis = "";
            }
            else
            {
                // Uses the current culture's short date pattern.
                ergebnis = datum.ToShortDateString();
            }
            return ergebnis;
        }
    }
}
