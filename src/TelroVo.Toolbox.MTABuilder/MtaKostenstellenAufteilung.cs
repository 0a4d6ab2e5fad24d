/*
 * Produces one [KostenstellenAufteilung] block with four field lines at the given indent, or an
 * empty string when every line comes back empty. GetMtaKostenstellenAufteilung fills the cost
 * number and the cost circle before writing.
 */
using TelroVo.Toolbox.MTABuilder.Funktion;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaKostenstellenAufteilung
    {
        public string plKostKreisNr = "";
        public string psKostNr = "";
        public string pcKostBetrag = "";
        public string psBezeichnung = "";

        #region SchreibeMtaObjekt
        public string SchreibeMtaObjekt(int Einzug = 8)
        {
            string x = "";

            x += Static.AusgabeZeile(psKostNr, "psKostNr", Einzug, true, true);
            x += Static.AusgabeZeile(plKostKreisNr, "plKostKreisNr", Einzug, true, true);
            x += Static.AusgabeZeile(pcKostBetrag, "pcKostBetrag", Einzug, true, true);
            x += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, true, true);


            if (x.Length > 0)
            {
                x = Static.Einzug(Einzug) + "[KostenstellenAufteilung]" + x;
                x = x + "\r\n" + Static.Einzug(Einzug) + "[END]";
                return x;
            }
            else
            {
                return "";
            }
        }
        #endregion

        public string GetMtaKostenstellenAufteilung(string Kost,
            string KostKreis,
            KkUmleiten KkUmleiten,
            int Einzug)
        {
            this.psKostNr = string.IsNullOrEmpty(Kost) ? "" : Kost;
            // The circle passed in ("1" or "2" from MtaKostenrechnung) is stored as whatever
            // KkUmleiten.ErsetzeKk returns for it. pcKostBetrag and psBezeichnung are not touched
            // here and keep their current values.
            this.plKostKreisNr = KkUmleiten.ErsetzeKk(KostKreis);
            return this.SchreibeMtaObjekt(Einzug);
        }


    }
}
