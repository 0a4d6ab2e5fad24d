/*
 * Turns one fixed-asset movement (InventarBewegung) into a [Bewegung] block of the MTA file.
 * BestimmeBewegungArt maps the source movement code to an MTA movement type, and that type decides
 * whether the movement is written at all. BewegungBrutto and BewegungErloes supply the gross
 * amount and sale proceeds. For the Addison provider, BewegungBetrag rewrites the amount. An
 * investment-deduction date and description are added for special depreciation. The public fields
 * are filled in on the instance as it goes, so the block holds values from this call plus anything
 * a caller set beforehand.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGBewegung
    {
        private bool NeuZugangVorhanden;

        /// <summary>
        /// Every value is kept as text. Several fields, such as psBelegNr, plLandNr or pcWaehrung,
        /// are not assigned in SchreibeMtaObjekt and are written exactly as they stand.
        /// </summary>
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

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, DateTime wjBeginn, DateTime wjEnde, Wirtschaftsgut inventarStamm, InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung, List<Investitionsabzugsbetrag> listinvestitionsabzugsbetrag, List<InvestitionsabzugsbetragInvZuordnung> listInvestitionsabzugsbetragInvZuordnung, int Einzug = 4)
        {
            // Movements mapped to type "0" are dropped before any field changes. Examples are
            // unknown codes, "2100" when AKHKBeginnWj is 0, and "8000" when not Addison.
            if (BestimmeBewegungArt(wjBeginn, wjEnde, inventarStamm, inventarBewegung, inventarentwicklung, false).Equals("0")) return;
            // A movement without KzIntExt is also skipped entirely.
            if (string.IsNullOrEmpty(inventarBewegung.KzIntExt)) return;

            pbyBewegungsart = BestimmeBewegungArt(wjBeginn, wjEnde, inventarStamm, inventarBewegung, inventarentwicklung, true);
            pcBetragBrutto = BewegungBrutto(inventarBewegung, inventarentwicklung);

            // For a new acquisition ("1300" with AKHKBeginnWj 0, type "1"), the gross amount comes
            // from the asset development's Akhk_Zugang instead of the movement's AhkBetrag.
            if (inventarBewegung.BewegArtNr == "1300" && inventarStamm.AKHKBeginnWj == 0 && inventarentwicklung != null)
            {
                pcBetragBrutto = inventarentwicklung.Akhk_Zugang.ToString("0.00");
            }

            pcBetrag1 = inventarBewegung.NAfa.ToString("0.00");
            // The gross string is parsed with the current culture and reformatted, so pcBetrag
            // starts equal to the gross amount.
            pcBetrag = Convert.ToDouble(pcBetragBrutto).ToString("0.00");

            if (pbyBewegungsart.Equals("6"))
            {
                //Durch das Ändern der AbschreibungsBasis wird bei uns die Abschreibung
                //buchhalterisch umgebucht (auf das neue Gewand). MTA will aber lieber
                //den Nettobetrag, diesen müssen wir also ermitteln.
                var dBruttoBetrag = decimal.Parse(pcBetrag, System.Globalization.CultureInfo.InvariantCulture);
                var dNettoBetrag = decimal.Parse(pcBetrag1, System.Globalization.CultureInfo.InvariantCulture);

                // Example: pcBetrag "150.00" and pcBetrag1 "50.00" give (150 − 50) / 100 = 1,
                // which replaces the amount.
                var diff = (dBruttoBetrag - dNettoBetrag) / 100;
                pcBetrag = diff.ToString();
            }

            // The provider match ignores case. For Addison, BewegungBetrag returns "0" for every
            // code except "8000", so other movements are written with pcBetrag "0".
            if (buildMtaAusgabe.Faktoren.ProviderName.ToLower().Equals("addison"))
                pcBetrag = BewegungBetrag(inventarBewegung, pcBetrag, pcBetrag1);

            pdtBelegdatum = inventarBewegung.BewegDatum;

            // The posting text takes precedence over the movement-type text. If both are empty,
            // psText keeps its current value.
            if (!string.IsNullOrEmpty(inventarBewegung.BuchTxt)) psText = inventarBewegung.BuchTxt;
            else if (!string.IsNullOrEmpty(inventarBewegung.BewegArtText))
                psText = inventarBewegung.BewegArtText;


            pcErlösVerkauf = BewegungErloes(inventarBewegung);

            // The gain or loss is written without decimals.
            plAbgangGewinnVerlust = inventarBewegung.Buchgewinn.ToString("0");

            // A positive StWert gives calculation flag "3". Zero or a negative value gives "2".
            // Text that Convert.ToDecimal cannot parse gives "0", and an empty StWert gives "2".
            if (!string.IsNullOrEmpty(inventarBewegung.StWert))
            {
                try
                {
                    pbyBerechnungskenner = Convert.ToDecimal(inventarBewegung.StWert) > (decimal)0
                        ? "3"
                        : "2";
                }
                catch
                {
                    pbyBerechnungskenner = "0";
                }
            }
            else
            {
                pbyBerechnungskenner = "2";
            }

            // Investitionsabzugsbetrag
            if (inventarBewegung.BewegKey == "1" && inventarBewegung.BewegArtNr == "2300") //Sonderabschreibung
            {
                // A single space is written when no matching deduction is found.
                pdtIABDatum = " ";
                psIABBez = " ";
                if (listInvestitionsabzugsbetragInvZuordnung.Count > 0 && listinvestitionsabzugsbetrag.Count > 0)
                {
                    // Assignments are matched on asset id and on the booking circle converted to
                    // text. Only the first match is used.
                    var listInvZuordnung = listInvestitionsabzugsbetragInvZuordnung.FindAll(x => x.WgID == inventarBewegung.WgId & x.BereichsId == inventarBewegung.Buchungskreis.ToString());
                    if (listInvZuordnung.Count > 0)
                    {
                        var IABZuordnung = listInvZuordnung.First();
                        // Matches the deduction on booking circle and on the assignment's InvestID.
                        var listIab = listinvestitionsabzugsbetrag.FindAll(x => x.BereichsId == IABZuordnung.BereichsId & x.InvestID == IABZuordnung.InvestID);
                        if (listIab.Count > 0)
                        {
                            Investitionsabzugsbetrag IAB = listIab.First();
                            pdtIABDatum = IAB.InvestAnfDat;
                            psIABBez = IAB.InvestBez;
                        }
                    }
                }
            }

            var mtaString = "";

            mtaString += Static.AusgabeZeile(pbyBewegungsart, "pbyBewegungsart", Einzug);
            mtaString += Static.AusgabeZeile(pcBetrag, "pcBetrag", Einzug);
            mtaString += Static.AusgabeZeile(pcBetrag1, "pcBetrag1", Einzug);
            mtaString += Static.AusgabeZeile(pcBetragBrutto, "pcBetragBrutto", Einzug);
            mtaString += Static.AusgabeZeile(pdtBelegdatum, "pdtBelegdatum", Einzug);
            mtaString += Static.AusgabeZeile(psText, "psText", Einzug);
            mtaString += Static.AusgabeZeile(psBelegNr, "psBelegNr", Einzug);
            mtaString += Static.AusgabeZeile(pcBetragFremdWährung, "pcBetragFremdWährung", Einzug);
            mtaString += Static.AusgabeZeile(plLandNr, "plLandNr", Einzug);
            mtaString += Static.AusgabeZeile(pcErlösVerkauf, "pcErlösVerkauf", Einzug);
            mtaString += Static.AusgabeZeile(plBuchMonat, "plBuchMonat", Einzug);
            mtaString += Static.AusgabeZeile(plBuchungsnummer, "plBuchungsnummer", Einzug);
            mtaString += Static.AusgabeZeile(plNrKtoUmbuchung, "plNrKtoUmbuchung", Einzug);
            mtaString += Static.AusgabeZeile(plNrWGUmbuchung, "plNrWGUmbuchung", Einzug);
            mtaString += Static.AusgabeZeile(plAbgangGewinnVerlust, "plAbgangGewinnVerlust", Einzug);
            mtaString += Static.AusgabeZeile(pbyZuschussTyp, "pbyZuschussTyp", Einzug);
            mtaString += Static.AusgabeZeile(pcWaehrung, "pcWaehrung", Einzug);
            mtaString += Static.AusgabeZeile(pbyBerechnungskenner, "pbyBerechnungskenner", Einzug, false);
            mtaString += Static.AusgabeZeile(pcProzentVonAHK, "pcProzentVonAHK", Einzug);
            mtaString += Static.AusgabeZeile(pdtIABDatum, "pdtIABDatum", Einzug);
            mtaString += Static.AusgabeZeile(psIABBez, "psIABBez", Einzug);

            // The block is written only if some field produced text. It is framed by [Bewegung]
            // and [END] at the same indent.
            if (mtaString.Length > 0)
            {
                mtaString = Static.Einzug(Einzug) + "[Bewegung]" + mtaString;
                mtaString = mtaString + "\r\n" + Static.Einzug(Einzug) + "[END]";

                buildMtaAusgabe.SchreibeMtaDatei(mtaString);
            }
        }
        
        /// <summary>
        /// Maps the source movement code to the MTA movement type; "0" means the movement is not
        /// exported. Codes "1300" and "2100" depend on whether the asset had acquisition costs at
        /// fiscal-year start. Code "4100" gives "7" when NAfa is 0 and "6" otherwise. Code "8000"
        /// reverses that for Addison and is "0" for any other provider. Codes "2500" and "6100"
        /// both map to "9".
        /// </summary>
        private string BestimmeBewegungArt(DateTime wjBeginn, DateTime wjEnde, Wirtschaftsgut inventarStamm, InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung, bool NeuzugangMerken)
        {
            var pbyBewegungsart = "";
            switch (inventarBewegung.BewegArtNr)
            {
                case "9999": pbyBewegungsart = "3";
                    break;
                case "1100": pbyBewegungsart = "8";
                    break;
                case "1300":
                    {
                        if (inventarStamm.AKHKBeginnWj == 0)
                            pbyBewegungsart = "1";
                        else
                            pbyBewegungsart = "2";

                        break;
                    }

                case "1400": pbyBewegungsart = "17";
                    break;
                case "1500": pbyBewegungsart = "4";
                    break;
                case "2100":
                    if (inventarStamm.AKHKBeginnWj == 0)
                        pbyBewegungsart = "0";
                    else
                        pbyBewegungsart = "14";
                    break;
                case "2300": pbyBewegungsart = "15";
                    break;
                case "2500": pbyBewegungsart = "9";
                    break;
                case "2700": pbyBewegungsart = "5";
                    break;
                case "4100":
                    if (inventarBewegung.NAfa == 0)
                        pbyBewegungsart = "7";
                    else
                        pbyBewegungsart = "6";
                    break;
                case "8000":
                    if (inventarBewegung.isAddison)
                    {
                        if (inventarBewegung.NAfa == 0)
                            pbyBewegungsart = "6";
                        else
                            pbyBewegungsart = "7";
                    }
                    else
                        pbyBewegungsart = "0";
                    break;

                case "6100": pbyBewegungsart = "9";
                    break;
                default: pbyBewegungsart = "0";
                    break;
            }

            return pbyBewegungsart;
        }

        private string BewegungNetto(InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung)
        {
            string pcBetrag;
            switch (inventarBewegung.BewegArtNr)
            {
                case "1100":
                case "1300": pcBetrag = inventarentwicklung != null ? inventarentwicklung.Akhk_Zugang.ToString("0.00") : "0,00"; // AHK-Zugang
                    break;
                case "2100": pcBetrag = inventarentwicklung != null ? inventarentwicklung.Buchwert_Abgang.ToString("0.00") : "0,00"; // Restbuchwert
                    break;
                case "4100":
                case "4300":
                case "1400":
                case "1900":
                case "2500":
                case "2700":
                    pcBetrag = string.IsNullOrEmpty(inventarBewegung.StWert) ? "0" : inventarBewegung.StWert;
                    break;
                case "1500":
                    pcBetrag = inventarBewegung.NAfa > 0 ? Convert.ToString(inventarBewegung.NAfa) : "0";
                    break;
                case "2300":
                case "2400": pcBetrag = string.IsNullOrEmpty(inventarBewegung.FoerderErst) ? "0" : inventarBewegung.FoerderErst;
                    break;
                default: pcBetrag = "0";
                    break;
            }

            return pcBetrag;
        }

        /// <summary>
        /// Returns the gross amount as text. It comes either from the movement's own strings
        /// (AhkBetrag or FoerderErst, "0" when empty) or from the asset development for "1100",
        /// "1500" and "9999". Those three give "0,00" when no development record exists. Any code
        /// not listed, and "8000" outside Addison, yields "0".
        /// </summary>
        private string BewegungBrutto(InventarBewegung inventarBewegung, Inventarentwicklung inventarentwicklung)
        {
            string pcBetrag;
            switch (inventarBewegung.BewegArtNr)
            {
                case "1100": pcBetrag = inventarentwicklung != null ? inventarentwicklung.Akhk_UmbuchungPlus.ToString("0.00") : "0,00"; // Umbuchung plus
                    break;
                case "2100":
                case "4100":
                case "1300":
                case "4300":
                case "1400":
                case "1900":
                case "2500":
                case "2700":
                    pcBetrag = string.IsNullOrEmpty(inventarBewegung.AhkBetrag) ? "0" : inventarBewegung.AhkBetrag;
                    break;
                case "8000":
                    if (inventarBewegung.isAddison)
                        pcBetrag = string.IsNullOrEmpty(inventarBewegung.AhkBetrag) ? "0" : inventarBewegung.AhkBetrag;
                    else
                        pcBetrag = "0";
                    break;  

                case "1500": pcBetrag = inventarentwicklung != null ? inventarentwicklung.Buchwert_Zuschreibung.ToString("0.00") : "0,00"; // Buchwert Zuschreibung
                    break;
                case "2300":
                case "2400": pcBetrag = string.IsNullOrEmpty(inventarBewegung.FoerderErst) ? "0" : inventarBewegung.FoerderErst;
                    break;
                case "9999": pcBetrag = inventarentwicklung != null ? inventarentwicklung.Akhk_Zuschreibung.ToString("0.00") : "0,00"; // Zuschreibungsbetrag

                    break;
                default: pcBetrag = "0";
                    break;
            }

            return pcBetrag;
        }

        /// <summary>
        /// Sale proceeds are carried only for "2700", "4100" and Addison "8000". Every other case,
        /// including an empty Erloes, gives "0,00".
        /// </summary>
        private string BewegungErloes(InventarBewegung inventarBewegung)
        {
            string x;
            switch (inventarBewegung.BewegArtNr)
            {
                case "2700":
                case "4100":
                    x = string.IsNullOrEmpty(inventarBewegung.Erloes) ? "0,00" : inventarBewegung.Erloes;
                    break;
                case "8000":
                    {
                        if (inventarBewegung.isAddison)
                            x = string.IsNullOrEmpty(inventarBewegung.Erloes) ? "0,00" : inventarBewegung.Erloes;
                        else
                            x = "0,00";
                        break;
                    }

                default: x = "0,00";
                    break;
            }

            return x;
        }

        /// <summary>
        /// Used only for Addison output; any code other than "8000" returns "0". The incoming
        /// pcBetrag parameter is overwritten locally, so the caller's value changes only through
        /// the return.
        /// </summary>
        private string BewegungBetrag(InventarBewegung inventarBewegung, string pcBetrag, string pcBetrag1)
        {
            var Ergebnis = "0";

            if (inventarBewegung.BewegArtNr == "8000")
            {
                //Bereits an anderer Stelle wurde "pcAfA" von den "AHK_UmbuchungPlus" abgezogen.
                //Somit sind wir hier gezwungen, dies rückgängig zu machen
                var dBruttoBetrag = decimal.Parse(pcBetrag, System.Globalization.CultureInfo.InvariantCulture);
                var dNettoBetrag = decimal.Parse(pcBetrag1, System.Globalization.CultureInfo.InvariantCulture);

                // Example: gross "200.00" and NAfa "100.00" give (200 − 100) / 100 = 1 as the
                // returned amount.
                var diff2 = (dBruttoBetrag - dNettoBetrag) / 100;
                pcBetrag = diff2.ToString();
                Ergebnis = pcBetrag;
            }
            
            return Ergebnis;
        }
    }
}
