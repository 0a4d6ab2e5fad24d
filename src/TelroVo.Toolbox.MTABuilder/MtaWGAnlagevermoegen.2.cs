/*
 * Writes the asset section of an MTA file. The constructor fixes the client number, the cut-off
 * date and a Wahr/Falsch flag, and parses the fiscal-year bounds. GetMtaAnlagevermoegen then
 * writes the header, one nested block per Wirtschaftsgut through a fresh MtaWGWirtschaftsgut, and
 * finally closes the section through BeendeMtaDatei. The header must come before the assets, and
 * its closing "[END]" comes only from that final call.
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
            PdtStichtag = wjEnde;
            pbBuchungskreis = bBuchungskreis ? "Wahr" : "Falsch";

            // Convert.ToDateTime parses with the current culture and throws FormatException on
            // text it cannot read, so bad fiscal-year strings fail here in the constructor.
            WjBeginn = Convert.ToDateTime(wjBeginn);
            WjEnde = Convert.ToDateTime(wjEnde);
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung, int Einzug = 0)
        {
            var mtaString = "";

            mtaString += Static.AusgabeZeile(PlMandantNr, "PlMandantNr", Einzug);
            mtaString += Static.AusgabeZeile(PdtStichtag, "PdtStichtag", Einzug);

            mtaString += Static.AusgabeZeile(pbBuchungskreis, "pbBuchungskreis", Einzug);

            if (mtaString.Length > 0) buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[Anlagevermögen]" + mtaString);
        }

        public bool GetMtaAnlagevermoegen(BuildMtaBuchung buildMtaAusgabe, List<Wirtschaftsgut> listeInventarStamm, List<Inventarentwicklung> listeInventarEntwicklung, List<InventarBewegung> listInventarBewegung, List<Investitionsabzugsbetrag> listInvestitionsabzugsbetrag, List<InvestitionsabzugsbetragInvZuordnung> listInvestitionsabzugsbetragInvZuordnung, int Einzug)
        {
            var kein_Anlagegutsatz = true;

            // Uses the default indent of 0, not Einzug, so the header is written at indent 0
            // whatever Einzug is, while the assets get Einzug + 2.
            this.SchreibeMtaObjekt(buildMtaAusgabe);
            foreach (Wirtschaftsgut InventarStamm in listeInventarStamm)
            {
                var mtaWirtschaftsgut = new MtaWGWirtschaftsgut();
                mtaWirtschaftsgut.SchreibeMtaObjekt(buildMtaAusgabe, WjBeginn, WjEnde, InventarStamm, listInventarBewegung, listeInventarEntwicklung, listInvestitionsabzugsbetrag, listInvestitionsabzugsbetragInvZuordnung, Einzug + 2);
                // An empty asset list leaves this true, and the flag is passed to BeendeMtaDatei
                // along with the closing tag.
                kein_Anlagegutsatz = false;
            }

            return buildMtaAusgabe.BeendeMtaDatei("[END]", kein_Anlagegutsatz);
        }
    }
}
