/*
 * Writes the [Anlagevermögen] section of an MTA file into a BuildMtaBuchung. The constructor
 * stores client number, closing date and a booking-circle flag, and parses the fiscal-year bounds.
 * GetMtaAnlagevermoegen writes this header first. It then has MtaWGWirtschaftsgut write each asset
 * at two more indent steps, and closes the section through BeendeMtaDatei.
 */
using System;
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGAnlagevermoegen
    {
        public string PlMandantNr = "";
        public string PdtStichtag = "";
        public string pbBuchungskreis = "";
        private DateTime WjBeginn;
        private DateTime WjEnde;

        public MtaWGAnlagevermoegen(string lMandantNr, string wjBeginn, string wjEnde, bool bBuchungskreis)
        {
            PlMandantNr = lMandantNr;
            // The closing date is the fiscal-year end string, passed through unchanged.
            PdtStichtag = wjEnde;
            // The flag is written as the text "Wahr" or "Falsch".
            pbBuchungskreis = bBuchungskreis ? "Wahr" : "Falsch";
            // Convert.ToDateTime parses with the current culture and throws on text it cannot
            // read, so both dates must be valid before any output is produced.
            WjBeginn = Convert.ToDateTime(wjBeginn);
            WjEnde = Convert.ToDateTime(wjEnde);
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung, int Einzug = 0)
        {
            string ZeileMta = "";
            ZeileMta += Static.AusgabeZeile(PlMandantNr, "PlMandantNr", Einzug);
            ZeileMta += Static.AusgabeZeile(PdtStichtag, "PdtStichtag", Einzug);
            ZeileMta += Static.AusgabeZeile(pbBuchungskreis, "pbBuchungskreis", Einzug);

            if (ZeileMta.Length > 0)
            {
                buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[Anlagevermögen]" + ZeileMta);
            }
        }

        public bool GetMtaAnlagevermoegen(BuildMtaBuchung buildMtaAusgabe, List<Wirtschaftsgut> listeInventarStamm, List<Inventarentwicklung> listeInventarEntwicklung, List<InventarBewegung> listInventarBewegung, List<Investitionsabzugsbetrag> listInvestitionsabzugsbetrag, List<InvestitionsabzugsbetragInvZuordnung> listInvestitionsabzugsbetragInvZuordnung, int Einzug)
        {
            bool ist_leer = true;
            // The header is written at the default indent of 0, independent of the Einzug passed
            // here.
            SchreibeMtaObjekt(buildMtaAusgabe);

            foreach (Wirtschaftsgut InventarStamm in listeInventarStamm)
            {
                MtaWGWirtschaftsgut ClassMtaWGWirtschaftsgut = new MtaWGWirtschaftsgut();
                ClassMtaWGWirtschaftsgut.SchreibeMtaObjekt(buildMtaAusgabe, WjBeginn, WjEnde, InventarStamm, listInventarBewegung, listeInventarEntwicklung, listInvestitionsabzugsbetrag, listInvestitionsabzugsbetragInvZuordnung, Einzug + 2);
                // ist_leer stays true only when the asset list is empty; that flag is handed to
                // BeendeMtaDatei, whose result is returned.
                ist_leer = false;
            }

            return buildMtaAusgabe.BeendeMtaDatei("[END]", ist_leer);
        }
    }
}
