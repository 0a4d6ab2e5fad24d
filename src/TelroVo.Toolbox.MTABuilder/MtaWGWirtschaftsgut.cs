/*
 * Writes one complete Wirtschaftsgut block: a header, then the nested Grundangaben, Kostenstelle
 * and Standort blocks, one Bewegung block per matching movement, the AfAZeitraum block, and
 * finally [END]. Each nested block sits two spaces deeper. Every writer appends directly through
 * SchreibeMtaDatei, so the order of the calls is the order in the file. The matching
 * Inventarentwicklung record is looked up once and shared by Grundangaben and every Bewegung
 * block.
 */
using System.Collections.Generic;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGWirtschaftsgut
    {
        private System.DateTime WjBeginn;
        private System.DateTime WjEnde;

        /// <summary>
        /// Stores the two dates in WjBeginn and WjEnde; SchreibeMtaObjekt takes its own wjBeginn
        /// and wjEnde parameters instead.
        /// </summary>
        public void MtaWirtschaftsgut(System.DateTime wjBebinn, System.DateTime wjEnde)
        {
            WjBeginn = wjBebinn;
            WjEnde = wjEnde;
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, 
                                      System.DateTime wjBeginn, 
                                      System.DateTime wjEnde, 
                                      Wirtschaftsgut inventarStamm, 
                                      List<InventarBewegung> listInventarBewegung, 
                                      List<Inventarentwicklung> listInventarEntwicklung,
                                      List<Investitionsabzugsbetrag> listinvestitionsabzugsbetrags,
                                      List<InvestitionsabzugsbetragInvZuordnung> listinvestitionsabzugsbetragInvZuordnungs,
                                      int Einzug = 4)
        {
            buildMtaAusgabe.SchreibeMtaDatei(Static.Einzug(Einzug) + "[Wirtschaftsgut]");

            // Find returns the first record with the same Inventarnummer and FibuKonto, or null
            // when none matches. With null, Grundangaben writes 0,00 for pcAnschaffungskosten and
            // pcNoAfABetrag.
            Inventarentwicklung inventarEntwicklung = listInventarEntwicklung.Find(x => (x.Inventarnummer.Equals(inventarStamm.Inventarnummer)) && (x.FibuKonto.Equals(inventarStamm.FibuKonto)));
            MtaWGGrundangaben mtaWgGrundangaben = new MtaWGGrundangaben();
            mtaWgGrundangaben.SchreibeMtaObjekt(buildMtaAusgabe, inventarStamm, inventarEntwicklung, Einzug + 2);

            MtaWGKostenstelle mtaWgKostenstelle = new MtaWGKostenstelle();
            mtaWgKostenstelle.SchreibeMtaObjekt(buildMtaAusgabe, inventarStamm, Einzug + 2);
            MtaWGStandort mtaWgStandort = new MtaWGStandort();
            mtaWgStandort.SchreibeMtaObjekt(buildMtaAusgabe, inventarStamm, Einzug + 2);
            #region Inventarbewegung
            // A movement belongs to the asset only when WgId matches, KontoNrNeu equals FibuKonto
            // and Buchungskreis matches. With no match no Bewegung block is written, and matches
            // keep their list order.
            List<InventarBewegung> inventarBewegungen = listInventarBewegung.FindAll(x => (x.WgId == inventarStamm.WgId) && (x.KontoNrNeu == inventarStamm.FibuKonto) && (x.Buchungskreis == inventarStamm.Buchungskreis));
            foreach (InventarBewegung item in inventarBewegungen)
            {
                MtaWGBewegung mtaWgBewegung = new MtaWGBewegung();
                mtaWgBewegung.SchreibeMtaObjekt(buildMtaAusgabe, 
                                                wjBeginn, 
                                                wjEnde, 
                                                inventarStamm, 
                                                item, 
                                                inventarEntwicklung,
                                                listinvestitionsabzugsbetrags,
                                                listinvestitionsabzugsbetragInvZuordnungs,
                                                Einzug + 2);
            }
            #endregion
            #region AfaZeitraum
            MtaWGAfaZeitraum mtaWgAfaZeitraum = new MtaWGAfaZeitraum();
            mtaWgAfaZeitraum.SchreibeMtaObjekt(buildMtaAusgabe, inventarStamm, Einzug + 2);
            #endregion
            buildMtaAusgabe.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
        }
    }
}
