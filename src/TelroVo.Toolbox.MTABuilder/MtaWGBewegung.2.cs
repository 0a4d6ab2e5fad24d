/*
 * Turns one inventory movement of an asset into a "[Bewegung]" block and writes it through
 * BuildMtaBuchung. SchreibeMtaObjekt first maps the movement type number to an MTA movement code
 * with BestimmeBewegungArt and drops movements coded "0" or lacking KzIntExt. It then derives the
 * amounts through BewegungBrutto and BewegungErloes, picks the text and the calculation flag,
 * looks up investment-deduction data for sales, and writes every field in a fixed order. All
 * values live in public fields, so an instance reused for several movements carries over any field
 * a later call does not set, such as psText, pcProzentVonAHK or the IAB fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGBewegung
    {
        public string pbyBewegungsart = "";
        public string pcBetrag = "";
        public string pcBetrag1 = "";
        public string pcBetragBrutto = "";
        public string pdtBelegdatum = "";
        public string psText = "";
        public string psBelegNr = "";
        public string pcBetragFremdWährung = "";
        public string plLandNr = "";
        public string pcErlösVerkauf = "";
        public string plBuchMonat = "";
        public string plBuchungsnummer = "";
        public string plNrKtoUmbuchung = "";
        public string plNrWGUmbuchung = "";
        public string plAbgangGewinnVerlust = "";
        public string pbyZuschussTyp = "";
        public string psZuschussGeber = "";
        public string pcWaehrung = "";
        public string pbyBerechnungskenner = "";
        public string pcProzentVonAHK = "";
        public string pdtIABDatum = "";
        public string psIABBez = "";

        private bool NeuZugangVorhanden = false;

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, DateTime wjBeginn, DateTime wjEnde, Wirtschaftsgut inventarStamm, InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung, List<Investitionsabzugsbetrag> listinvestitionsabzugsbetrag, List<InvestitionsabzugsbetragInvZuordnung> listInvestitionsabzugsbetragInvZuordnung, int Einzug = 4)
        {
            // Movements whose type number is not mapped, and 2100 movements of an asset with
            // AKHKBeginnWj of 0, yield "0" and leave no output and no changed fields.
            if (BestimmeBewegungArt(wjBeginn, wjEnde, inventarStamm, inventarBewegung, inventarentwicklung, false).Equals("0"))
            {
                return;
            }

            // This check comes before any field is assigned, so a skipped movement leaves the
            // instance unchanged.
            if (string.IsNullOrEmpty(inventarBewegung.KzIntExt))
            {
                return;
            }

            pbyBewegungsart = BestimmeBewegungArt(wjBeginn, wjEnde, inventarStamm, inventarBewegung, inventarentwicklung, true);
            pcBetragBrutto = BewegungBrutto(inventarBewegung, inventarentwicklung);

            // For a new acquisition (1300 on an asset with AKHKBeginnWj 0), the gross amount comes
            // from the development record's Akhk_Zugang instead of AhkBetrag, when such a record
            // exists.
            if (inventarBewegung.BewegArtNr == "1300" && inventarStamm.AKHKBeginnWj == 0 && inventarentwicklung != null)
            {
                pcBetragBrutto = inventarentwicklung.Akhk_Zugang.ToString("0.00");
            }

            pcBetrag1 = inventarBewegung.NAfa.ToString("0.00");
            pcBetrag = Convert.ToDouble(pcBetragBrutto).ToString("0.00");

            // Code "6" arises only from type 4100 with a non-zero NAfa; in that case the amount is
            // replaced by the tax value at the start of the fiscal year.
            if (pbyBewegungsart.Equals("6"))
            {
                pcBetrag = inventarStamm.StWertWjBeg.ToString("0.00");
                pbyBerechnungskenner = "4"; //*** Gewinn ** Verlust
                pcProzentVonAHK = "100";    //*** Abgang Anlagevermoegen: 100 %
            }

            pdtBelegdatum = inventarBewegung.BewegDatum;

            // Booking text wins over the movement type text; if both are empty, psText keeps its
            // previous value, which is "" on a fresh instance.
            if (!string.IsNullOrEmpty(inventarBewegung.BuchTxt))
            {
                psText = inventarBewegung.BuchTxt;
            }
            else if (!string.IsNullOrEmpty(inventarBewegung.BewegArtText))
            {
                psText = inventarBewegung.BewegArtText;
            }

            pcErlösVerkauf = BewegungErloes(inventarBewegung);

            // The "0" format gives a whole number, e.g. 12.4 becomes "12" and -3.6 becomes "-4".
            plAbgangGewinnVerlust = inventarBewegung.Buchgewinn.ToString("0");

            // Except for code "6", which keeps the "4" set above: positive tax value gives "3",
            // zero or negative gives "2", unparseable text gives "0", and a missing value gives
            // "2". The parse follows the current culture.
            if (!pbyBewegungsart.Equals("6") && !string.IsNullOrEmpty(inventarBewegung.StWert))
            {
                try
                {
                    pbyBerechnungskenner = Convert.ToDecimal(inventarBewegung.StWert) > 0 ? "3" : "2"; //*** Brutto Preis und Bewertungsbewegung ** AHK und EUR-Bewegung
                }
                catch
                {
                    pbyBerechnungskenner = "0";
                }
            }
            else if (!pbyBewegungsart.Equals("6"))
            {
                pbyBerechnungskenner = "2"; //*** Brutto Preis und Bewertungsbewegung ** AHK und EUR-Bewegung
            }

            // Only sales with BewegKey "1" get IAB fields. They are first set to a single space,
            // so they stay a space rather than "" when no matching record is found.
            if (inventarBewegung.BewegKey == "1" && inventarBewegung.BewegArtNr == "2300")
            {
                pdtIABDatum = " ";
                psIABBez = " ";

                if (listInvestitionsabzugsbetragInvZuordnung.Count > 0 && listinvestitionsabzugsbetrag.Count > 0)
                {
                    // Assignments are matched on the asset id and on BereichsId equal to the
                    // movement's Buchungskreis as text.
                    List<InvestitionsabzugsbetragInvZuordnung> listIABInvZuordnung = listInvestitionsabzugsbetragInvZuordnung.FindAll(x => x.WgID == inventarBewegung.WgId & x.BereichsId == inventarBewegung.Buchungskreis.ToString());

                    if (listIABInvZuordnung.Count > 0)
                    {
                        // With several matches, only the first assignment is used, and below it
                        // only the first deduction record with the same BereichsId and InvestID.
                        InvestitionsabzugsbetragInvZuordnung IABZuordnung = listIABInvZuordnung.First();
                        List<Investitionsabzugsbetrag> listIAB = listinvestitionsabzugsbetrag.FindAll(x => x.BereichsId == IABZuordnung.BereichsId & x.InvestID == IABZuordnung.InvestID);

                        if (listIAB.Count > 0)
                        {
                            Investitionsabzugsbetrag IAB = listIAB.First();
                            pdtIABDatum = IAB.InvestAnfDat;
                            psIABBez = IAB.InvestBez;
                        }
                    }
                }
            }

            /*
             * **************************************************************************
             * Dateiausgabe
             * **************************************************************************
            */
            string ZeileMta = "";

            // Fields are written in this fixed order whatever their values; only
            // pbyBerechnungskenner is passed a fourth argument, false.
            ZeileMta += Static.AusgabeZeile(pbyBewegungsart, "pbyBewegungsart", Einzug);
            ZeileMta += Static.AusgabeZeile(pcBetrag, "pcBetrag", Einzug);
            ZeileMta += Static.AusgabeZeile(pcBetrag1, "pcBetrag1", Einzug);
            ZeileMta += Static.AusgabeZeile(pcBetragBrutto, "pcBetragBrutto", Einzug);
            ZeileMta += Static.AusgabeZeile(pdtBelegdatum, "pdtBelegdatum", Einzug);
            ZeileMta += Static.AusgabeZeile(psText, "psText", Einzug);
            ZeileMta += Static.AusgabeZeile(psBelegNr, "psBelegNr", Einzug);
            ZeileMta += Static.AusgabeZeile(pcBetragFremdWährung, "pcBetragFremdWährung", Einzug);
            ZeileMta += Static.AusgabeZeile(plLandNr, "plLandNr", Einzug);
            ZeileMta += Static.AusgabeZeile(pcErlösVerkauf, "pcErlösVerkauf", Einzug);
            ZeileMta += Static.AusgabeZeile(plBuchMonat, "plBuchMonat", Einzug);
            ZeileMta += Static.AusgabeZeile(plBuchungsnummer, "plBuchungsnummer", Einzug);
            ZeileMta += Static.AusgabeZeile(plNrKtoUmbuchung, "plNrKtoUmbuchung", Einzug);
            ZeileMta += Static.AusgabeZeile(plNrWGUmbuchung, "plNrWGUmbuchung", Einzug);
            ZeileMta += Static.AusgabeZeile(plAbgangGewinnVerlust, "plAbgangGewinnVerlust", Einzug);
            ZeileMta += Static.AusgabeZeile(pbyZuschussTyp, "pbyZuschussTyp", Einzug);
            ZeileMta += Static.AusgabeZeile(pcWaehrung, "pcWaehrung", Einzug);
            ZeileMta += Static.AusgabeZeile(pbyBerechnungskenner, "pbyBerechnungskenner", Einzug, false);
            ZeileMta += Static.AusgabeZeile(pcProzentVonAHK, "pcProzentVonAHK", Einzug);
            ZeileMta += Static.AusgabeZeile(pdtIABDatum, "pdtIABDatum", Einzug);
            ZeileMta += Static.AusgabeZeile(psIABBez, "psIABBez", Einzug);

            // The block is framed with "[Bewegung]" and a CRLF plus "[END]" line at the same
            // indent, and it is written only if the field lines produced any text.
            if (ZeileMta.Length > 0)
            {
                ZeileMta = Static.Einzug(Einzug) + "[Bewegung]" + ZeileMta;
                ZeileMta = ZeileMta + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(ZeileMta);
            }
        }

        /*
         * **************************************************************************
         * Bewegungsarten im  MTA-Satz zuordnen
         * **************************************************************************
        */
        private string BestimmeBewegungArt(DateTime wjBeginn, DateTime wjEnde, Wirtschaftsgut inventarStamm, InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung, bool NeuzugangMerken)
        {
            // Maps the movement type number to the MTA movement code. Two cases depend on the
            // asset: 1300 gives "1" when AKHKBeginnWj is 0 and "2" otherwise, and 2100 gives "0"
            // (skip) or "14" the same way. Type 4100 depends on NAfa, e.g. NAfa 150 gives "6" and
            // NAfa 0 gives "7". Types 2500 and 6100 both give "9", and every unlisted number gives
            // "0".
            string Result;

            switch (inventarBewegung.BewegArtNr)
            {
                case "9999": // Bruttopreisbewegung
                    Result = "3";
                    break;
                case "1100": // Zubehör
                    Result = "8";
                    break;
                case "1300":
                    if (inventarStamm.AKHKBeginnWj == 0)
                    {
                        Result = "1"; //*** Neuzugang
                    }
                    else
                    {
                        Result = "2"; //*** Aktivierung
                    }
                    break;
                case "1400":
                    Result = "17";
                    break;
                case "1500":
                    Result = "4"; //*** Zuschreibung
                    break;
                case "2100":
                    if (inventarStamm.AKHKBeginnWj == 0)
                    {
                        Result = "0"; //*** Ohne Auswahl
                    }
                    else
                    {
                        Result = "14"; //*** Abgang AV
                    }
                    break;
                case "2300": // Verkauf/Verschrottung/Entnahme
                    Result = "15"; //*** Abgang AV (Abschaffen/Verkaufen)
                    break;
                case "2500":
                    Result = "9"; //*** Komplettabschreibung
                    break;
                case "2700":
                    Result = "5"; //*** Sonderabschreibung
                    break;
                case "4100":
                    if (inventarBewegung.NAfa == 0)
                    {
                        Result = "7"; //*** Steuerliche AfA
                    }
                    else
                    {
                        Result = "6"; //*** Abschreibung
                    }
                    break;
                case "6100":
                    Result = "9"; //*** Komplettabschreibung
                    break;
                default:
                    Result = "0"; //*** Ohne Auswahl
                    break;
            }

            return Result;
        }

        //*** Netto-Werte
        private string BewegungNetto(InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung)
        {
            // Derives a net amount per movement type. Types 1100 and 1300 take Akhk_Zugang and
            // 2100 takes Buchwert_Abgang from the development record, falling back to the literal
            // "0,00" when it is null. Other listed types pass StWert or FoerderErst through as
            // text, and the rest give "0". The "0.00" format uses the current culture's decimal
            // separator, so it matches the literal only under a comma culture.
            string Result;
            switch (inventarBewegung.BewegArtNr)
            {
                case "1100":
                case "1300":
                    Result = inventarentwicklung != null ? inventarentwicklung.Akhk_Zugang.ToString("0.00") : "0,00";
                    break;
                case "2100":
                    Result = inventarentwicklung != null ? inventarentwicklung.Buchwert_Abgang.ToString("0.00") : "0,00";
                    break;
                case "4100":
                case "4300":
                case "1400":
                case "1900":
                case "2500":
                case "2700":
                    Result = string.IsNullOrEmpty(inventarBewegung.StWert) ? "0" : inventarBewegung.StWert;
                    break;
                case "1500":
                    // Convert.ToString without a format keeps NAfa's default text instead of two
                    // decimals, and a zero or negative NAfa gives "0".
                    Result = inventarBewegung.NAfa > 0 ? Convert.ToString(inventarBewegung.NAfa) : "0";
                    break;
                case "2300":
                case "2400":
                    Result = string.IsNullOrEmpty(inventarBewegung.FoerderErst) ? "0" : inventarBewegung.FoerderErst;
                    break;
                default:
                    Result = "0";
                    break;
            }

            return Result;
        }

        private string BewegungBrutto(InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung)
        {
            // Picks the gross amount per movement type. Type 1100 uses Akhk_UmbuchungPlus, 1500
            // uses Buchwert_Zuschreibung and 9999 uses Akhk_Zuschreibung from the development
            // record, with the literal "0,00" when it is null. The other listed types pass
            // AhkBetrag or FoerderErst through as raw text, and the rest give "0".
            // SchreibeMtaObjekt re-parses this result into pcBetrag, so raw text must be numeric
            // in the current culture.
            string Result;
            switch (inventarBewegung.BewegArtNr)
            {
                case "1100":
                    Result = inventarentwicklung != null ? inventarentwicklung.Akhk_UmbuchungPlus.ToString("0.00") : "0,00";
                    break;
                case "2100":
                case "4100":
                case "1300":
                case "4300":
                case "1400":
                case "1900":
                case "2500":
                case "2700":
                    Result = string.IsNullOrEmpty(inventarBewegung.AhkBetrag) ? "0" : inventarBewegung.AhkBetrag;
                    break;
                case "1500":
                    Result = inventarentwicklung != null ? inventarentwicklung.Buchwert_Zuschreibung.ToString("0.00") : "0,00";
                    break;
                case "2300":
                case "2400":
                    Result = string.IsNullOrEmpty(inventarBewegung.FoerderErst) ? "0" : inventarBewegung.FoerderErst;
                    break;
                case "9999":
                    Result = inventarentwicklung != null ? inventarentwicklung.Akhk_Zuschreibung.ToString("0.00") : "0,00";
                    break;
                default:
                    Result = "0";
                    break;
            }

            return Result;
        }

        private string BewegungErloes(InventarBewegung inventarBewegung)
        {
            // Only types 2700 and 4100 carry a sale revenue, taken as raw Erloes text; an empty
            // Erloes and every other type give "0,00".
            string Result;
            switch (inventarBewegung.BewegArtNr)
            {
                case "2700":
                case "4100":
                    Result = string.IsNullOrEmpty(inventarBewegung.Erloes) ? "0,00" : inventarBewegung.Erloes;
                    break;
                default:
                    Result = "0,00";
                    break;
            }

            return Result;
        }
    }
}
